// Stand-in for TFHKADIR.Tfhka, the link class of The Factory HKA fiscal printers (not the vendor's
// library): a healthy, idle printer. Every call goes to the journal; the counters (last invoice,
// last credit note, last Z, serial) and the open document live in the state file (Stubs.Dispositivo)
// and move when the open invoice or credit note is paid in full ("1.." or "f.." command, or "2.."
// partial payments reaching its total), or a Z is done. Sale lines are read in the calling model's
// layout; a percentage discount or surcharge ("p-"/"p+" on the last line, or on the subtotal after
// "3"; "p*"/"p#" on the subtotal) changes the open document's total.
// The status reports (S1, S2, S3) are written to the file the driver names, one line, with the
// fields at the places where the calling driver's model reads them.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Stubs;

namespace TFHKADIR
{
    public class Tfhka
    {
        private const string D = "tfhka";
        private const int Ninguno = 0, Factura = 1, NotaCredito = 2, NoFiscal = 3;

        /// <summary>Places of the S1 fields per model: factura, nota de credito, Z (8 digits each),
        /// serial and its width; a model whose driver strips the "S" gets a line that starts with it.
        /// Sale lines carry a quantity of LargoCantidad digits, the last three the thousandths.</summary>
        private class Formato
        {
            public int Factura, NC, Z, Serial, LargoSerial, TotalS2 = 50, ModoS3 = 92, LargoCantidad = 8;
            public bool ConS;
            public decimal[] Tasas = { 16, 8, 22 };
        }

        private static readonly Formato FormatoVe = new Formato { Factura = 20, Z = 42, Serial = 65, LargoSerial = 10, NC = 87 };
        private static readonly Formato FormatoLargo = new Formato { Factura = 20, NC = 46, Z = 72, Serial = 91, LargoSerial = 10 };
        private static readonly Formato FormatoPan = new Formato { Factura = 20, Z = 42, NC = 87, Serial = 102, LargoSerial = 13, Tasas = new decimal[] { 7, 10, 15 } };
        private static readonly Formato FormatoDom = new Formato { ConS = true, NC = 46, Factura = 72, Z = 98, Serial = 117, LargoSerial = 6, LargoCantidad = 9 };

        private static readonly Dictionary<string, Formato> Modelos = new Dictionary<string, Formato>
        {
            { "TFHKA112", FormatoVe }, { "TFHKA350Star", FormatoVe }, { "TFHKAOKI", FormatoVe }, { "TFHKAOKI_MEDIA_CARTA", FormatoVe },
            { "TFHKA350StarPan", FormatoPan },
            { "TFHKADascom230", FormatoLargo }, { "TFHKAPP9", FormatoLargo }, { "Pantum", FormatoLargo },
            { "TFHKA_SRP280", FormatoLargo }, { "TFHKA_TALLY1140", FormatoLargo },
            { "TFHKA_SRP280Dom", FormatoDom },
            { "TFHKA350StarDom", new Formato { ConS = true, NC = 46, Factura = 72, Z = 98, Serial = 117, LargoSerial = 6, TotalS2 = 52, LargoCantidad = 9 } },
        };

        private readonly Formato formato;

        /// <summary>The printer's model is the driver class that opens the link.</summary>
        public Tfhka(string puerto)
        {
            Type driver = new StackTrace().GetFrames().Select(f => f.GetMethod().DeclaringType)
                .First(t => t != typeof(Tfhka));
            while (driver.DeclaringType != null)
                driver = driver.DeclaringType;
            if (!Modelos.TryGetValue(driver.Name, out formato))
                formato = FormatoVe;
            Dispositivo.Diario(D, "Tfhka " + puerto);
            Status_Error = string.Empty;
        }

        /// <summary>Fiscal status (2 digits) and error code, as ReadFpStatus leaves them.</summary>
        public string Status_Error { get; private set; }

        public bool OpenFpctrl(string puerto)
        {
            Dispositivo.Diario(D, "OpenFpctrl " + puerto);
            return true;
        }

        public bool CloseFpctrl()
        {
            Dispositivo.Diario(D, "CloseFpctrl");
            return true;
        }

        public bool CheckFprinter()
        {
            Dispositivo.Diario(D, "CheckFprinter");
            return true;
        }

        /// <summary>04 fiscal mode idle, 05 issuing a fiscal document, 06 a non-fiscal one; error 00.</summary>
        public bool ReadFpStatus()
        {
            Dispositivo.Diario(D, "ReadFpStatus");
            long documento = Dispositivo.Leer(D + ".documento", Ninguno);
            int estado = documento == Ninguno ? 4 : documento == NoFiscal ? 6 : 5;
            Status_Error = estado.ToString("00") + "  00";
            return true;
        }

        public bool SendCmd(string cmd)
        {
            Dispositivo.Diario(D, "SendCmd " + cmd);
            long documento = Dispositivo.Leer(D + ".documento", Ninguno);
            if (EsRenglon(cmd, 1) && !char.IsLetterOrDigit(cmd[0]))
            {
                // Sale line: rate code, price (8+2 digits), quantity (5+3 digits; 6+3 and a "|code|"
                // field in the Dominican models), description;
                // after the header of a credit note ("iF": the invoice it refers to), a line of it.
                if (documento == Ninguno)
                    Dispositivo.Guardar(D + ".documento", Factura);
                Sumar(cmd.Substring(1), "!\"#".IndexOf(cmd[0]));
            }
            else if (cmd.StartsWith("d") && EsRenglon(cmd, 2) && char.IsDigit(cmd[1]))
            {
                Dispositivo.Guardar(D + ".documento", NotaCredito);
                Sumar(cmd.Substring(2), cmd[1] - '1');
            }
            else if (cmd.Length >= 3 && (cmd[0] == '1' || cmd[0] == 'f') && char.IsDigit(cmd[1]) && char.IsDigit(cmd[2]))
                Cerrar(documento);
            else if (cmd.Length == 15 && cmd[0] == '2' && cmd.All(char.IsDigit) &&
                     Dispositivo.Sumar(D + ".pagado", long.Parse(cmd.Substring(3))) >= Dispositivo.Leer(D + ".total", 0))
                Cerrar(documento);
            else if (cmd == "3")
                Dispositivo.Guardar(D + ".base", Dispositivo.Leer(D + ".total", 0));
            else if (cmd.Length > 2 && cmd[0] == 'p' && "-+*#".IndexOf(cmd[1]) >= 0 && cmd.Skip(2).All(char.IsDigit))
                Ajustar(cmd[1], long.Parse(cmd.Substring(2)));
            else if (cmd == "7")
                Cerrar(Ninguno);
            else if (cmd.StartsWith("80") && documento == Ninguno)
                Dispositivo.Guardar(D + ".documento", NoFiscal);
            else if (cmd.StartsWith("81") && documento == NoFiscal)
                Cerrar(Ninguno);
            else if (cmd.StartsWith("iF") && documento == Ninguno)
                Dispositivo.Guardar(D + ".documento", NotaCredito);
            else if (cmd.StartsWith("I0Z"))
                Dispositivo.Sumar(D + ".z", 1);
            return true;
        }

        private bool EsRenglon(string cmd, int inicio)
        {
            int largo = 10 + formato.LargoCantidad;
            return cmd.Length >= inicio + largo && cmd.Skip(inicio).Take(largo).All(char.IsDigit);
        }

        /// <summary>Adds a line (price and quantity digits) with its rate to the document's total, in cents;
        /// the line is what a following "p-"/"p+" applies to.</summary>
        private void Sumar(string digitos, int tasa)
        {
            decimal monto = long.Parse(digitos.Substring(0, 10)) / 100m * long.Parse(digitos.Substring(10, formato.LargoCantidad)) / 1000m;
            if (tasa >= 0 && tasa < formato.Tasas.Length)
                monto *= 1 + formato.Tasas[tasa] / 100;
            long centavos = (long)Math.Round(monto * 100);
            Dispositivo.Sumar(D + ".total", centavos);
            Dispositivo.Guardar(D + ".base", centavos);
        }

        /// <summary>Takes a percentage (2 decimals) off ('-', '*') or adds it ('+', '#') to the document's
        /// total, worked out on the last line or the subtotal ("p-"/"p+"), or on the subtotal ("p*"/"p#").</summary>
        private static void Ajustar(char signo, long porcentaje)
        {
            long sobre = Dispositivo.Leer(D + ("-+".IndexOf(signo) >= 0 ? ".base" : ".total"), 0);
            long monto = (long)Math.Round(sobre * porcentaje / 10000m);
            Dispositivo.Sumar(D + ".total", "-*".IndexOf(signo) >= 0 ? -monto : monto);
        }

        /// <summary>Ends the open document; a paid invoice or credit note moves its counter.</summary>
        private static void Cerrar(long documento)
        {
            if (documento == Factura)
                Dispositivo.Sumar(D + ".factura", 1);
            else if (documento == NotaCredito)
                Dispositivo.Sumar(D + ".nc", 1);
            Dispositivo.Guardar(D + ".documento", Ninguno);
            Dispositivo.Guardar(D + ".total", 0);
            Dispositivo.Guardar(D + ".pagado", 0);
        }

        /// <summary>Writes the report asked for (S1 counters, S2 open document, S3 mode) to archivo.</summary>
        public bool UploadReportCmd(string cmd, string archivo)
        {
            Dispositivo.Diario(D, "UploadReportCmd " + cmd + " " + archivo);
            char[] linea = new string('0', 130).ToCharArray();
            Action<int, string> poner = (pos, valor) => valor.CopyTo(0, linea, pos, valor.Length);
            if (cmd == "S1")
            {
                poner(formato.Factura, Dispositivo.Leer(D + ".factura", 0).ToString("00000000"));
                poner(formato.NC, Dispositivo.Leer(D + ".nc", 0).ToString("00000000"));
                poner(formato.Z, Dispositivo.Leer(D + ".z", 0).ToString("00000000"));
                string serial = Dispositivo.Leer(D + ".serial", 123456789).ToString().PadLeft(formato.LargoSerial - 1, '0');
                poner(formato.Serial, "Z" + serial.Substring(serial.Length - (formato.LargoSerial - 1)));
            }
            else if (cmd == "S2")
                poner(formato.TotalS2, Dispositivo.Leer(D + ".total", 0).ToString("0000000000000"));
            else if (cmd == "S3")
                poner(formato.ModoS3, "04");
            string texto = new string(linea);
            if (formato.ConS)
                texto = "S" + texto.Substring(1);
            File.WriteAllText(archivo, texto + "\r\n");
            return true;
        }
    }
}
