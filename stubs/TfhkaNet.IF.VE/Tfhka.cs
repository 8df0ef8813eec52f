// Stand-in for the vendor library TfhkaNet (namespace TfhkaNet.IF.VE), not the vendor's code: the
// Tfhka link and the S1/S2/S3 status objects, only the members that the TFHKA_PP9PLUS_2211,
// TFHKA_SRP_2204 and TFHKA_SRP_2208 drivers call. It answers as a healthy, idle printer: each call
// is one journal line (Stubs.Dispositivo), the counters (last invoice, credit note, Z report) live
// in the state file under "tfhkanet.*" and move when a document is closed or a Z report is done.
// Commands are read in the layout the drivers build them: an item is a rate prefix, the price and
// quantity digits (widths set by system flag 21) and the text; "2" + method + amount is a partial
// payment (on methods 20 to 24, foreign currency, the amount due grows by the IGTF at the rate S3
// reports, on the part of the payment that goes to the sale); "1" + method pays the rest and closes
// the document. A command it can't take (unknown, bad digits, a reprint of a document not printed
// yet) answers false and leaves error 80.
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using Stubs;

namespace TfhkaNet.IF.VE
{
    public class S1PrinterData
    {
        public int LastInvoiceNumber { get; set; }
        public int LastCreditNoteNumber { get; set; }
        public int AuditReportsCounter { get; set; }
        public string RegisteredMachineNumber { get; set; }
    }

    public class S2PrinterData
    {
        public double AmountPayable { get; set; }
    }

    public class S3PrinterData
    {
        public double Tax1 { get; set; }
        public double Tax2 { get; set; }
        public double Tax3 { get; set; }
        public double TaxIGTF { get; set; }
        public int TypeTax1 { get; set; }
        public int TypeTax2 { get; set; }
        public int TypeTax3 { get; set; }
        public int TypeTaxIGTF { get; set; }
        public int[] AllSystemFlags { get; set; }
    }

    public class Tfhka
    {
        private const string Nombre = "tfhkanet";
        private string puerto;
        private bool abierto;
        // 'F' invoice, 'C' credit note, 'N' non-fiscal document, ' ' none.
        private char documento = ' ';
        private decimal porPagar, ultimoRenglon, igtf;
        private string anterior = string.Empty;
        private string error = "00";

        /// <summary>
        /// Filled by ReadFpStatus: the two-digit state, two spaces, the error code and the port, so
        /// that both "first 2 + next 5 characters" and "third field split by spaces" find them.
        /// </summary>
        public string Status_Error { get; private set; }

        public bool OpenFpCtrl(string puerto)
        {
            Dispositivo.Diario(Nombre, "OpenFpCtrl " + puerto);
            this.puerto = puerto;
            abierto = true;
            return true;
        }

        public void CloseFpCtrl()
        {
            Dispositivo.Diario(Nombre, "CloseFpCtrl");
            abierto = false;
        }

        public bool CheckFPrinter()
        {
            Dispositivo.Diario(Nombre, "CheckFPrinter");
            return abierto;
        }

        public void ReadFpStatus()
        {
            Dispositivo.Diario(Nombre, "ReadFpStatus");
            string estado = documento == 'F' || documento == 'C' ? "05" : documento == 'N' ? "06" : "04";
            Status_Error = estado + "  " + error.PadRight(3) + " " + puerto;
        }

        public bool SendCmd(string cmd)
        {
            Dispositivo.Diario(Nombre, "SendCmd " + cmd);
            bool ok = abierto && Ejecutar(cmd);
            error = ok ? "00" : abierto ? "80" : "128";
            anterior = cmd;
            return ok;
        }

        public S1PrinterData GetS1PrinterData()
        {
            Dispositivo.Diario(Nombre, "GetS1PrinterData");
            return new S1PrinterData
            {
                LastInvoiceNumber = (int)Dispositivo.Leer(Nombre + ".factura", 0),
                LastCreditNoteNumber = (int)Dispositivo.Leer(Nombre + ".nc", 0),
                AuditReportsCounter = (int)Dispositivo.Leer(Nombre + ".z", 0),
                RegisteredMachineNumber = "Z1F" + Dispositivo.Leer(Nombre + ".serial", 1000001).ToString("D7"),
            };
        }

        public S2PrinterData GetS2PrinterData()
        {
            Dispositivo.Diario(Nombre, "GetS2PrinterData");
            return new S2PrinterData { AmountPayable = (double)Math.Round(porPagar, 2) };
        }

        public S3PrinterData GetS3PrinterData()
        {
            Dispositivo.Diario(Nombre, "GetS3PrinterData");
            int[] banderas = new int[64];
            banderas[21] = (int)Dispositivo.Leer(Nombre + ".flag21", 0);
            banderas[50] = (int)Dispositivo.Leer(Nombre + ".flag50", 0);
            return new S3PrinterData
            {
                Tax1 = (double)Tasa('!'), Tax2 = (double)Tasa('"'), Tax3 = (double)Tasa('#'),
                TaxIGTF = (double)TasaIgtf(),
                TypeTax1 = 2, TypeTax2 = 2, TypeTax3 = 2, TypeTaxIGTF = 2,
                AllSystemFlags = banderas,
            };
        }

        /// <summary>Writes the S1 status to a file, one field a line: 2 last invoice, 4 last debit
        /// note, 6 last credit note, 11 last Z, 13 serial (the lines the drivers read).</summary>
        public bool UploadStatusCmd(string cmd, string archivo)
        {
            Dispositivo.Diario(Nombre, "UploadStatusCmd " + cmd + " " + archivo);
            if (cmd != "S1")
                return false;
            string[] lineas = new string[16];
            lineas[2] = Dispositivo.Leer(Nombre + ".factura", 0).ToString("D8");
            lineas[4] = Dispositivo.Leer(Nombre + ".nd", 0).ToString("D8");
            lineas[6] = Dispositivo.Leer(Nombre + ".nc", 0).ToString("D8");
            lineas[11] = Dispositivo.Leer(Nombre + ".z", 0).ToString("D8");
            lineas[13] = "Z1F" + Dispositivo.Leer(Nombre + ".serial", 1000001).ToString("D7");
            File.WriteAllLines(archivo, lineas.Select(l => l ?? string.Empty));
            return true;
        }

        private bool Ejecutar(string cmd)
        {
            if (cmd.Length == 0)
                return false;
            if (cmd == "I0X" || cmd == "e" || cmd == "w" || cmd == "3" || cmd[0] == 'i' || cmd[0] == '@')
                return true;
            if (cmd == "I0Z")
            {
                Dispositivo.Sumar(Nombre + ".z", 1);
                return true;
            }
            if (cmd == "7")
            {
                documento = ' ';
                porPagar = igtf = 0;
                return true;
            }
            if (cmd.StartsWith("800") || cmd.StartsWith("810"))
            {
                documento = cmd.StartsWith("800") ? 'N' : ' ';
                return true;
            }
            if (cmd.StartsWith("RF") || cmd.StartsWith("RC"))
                return Reimpresion(cmd);
            if (cmd.StartsWith("p-") || cmd.StartsWith("p+"))
                return Ajuste(cmd);
            if ("!\"# ".IndexOf(cmd[0]) >= 0)
                return Renglon(cmd, 1, 'F', cmd[0]);
            if (cmd.Length > 1 && cmd[0] == 'd' && "0123".IndexOf(cmd[1]) >= 0)
                return Renglon(cmd, 2, 'C', " !\"#"[cmd[1] - '0']);
            if ("¡¢£\u00A0".IndexOf(cmd[0]) >= 0)
                return Renglon(cmd, 1, 'C', "!\"# "["¡¢£\u00A0".IndexOf(cmd[0])]);
            if (cmd[0] == '2' && cmd.Length > 3)
            {
                decimal monto;
                if (!Digitos(cmd.Substring(3), Ancho(2).Item1, Ancho(2).Item2, out monto))
                    return false;
                if (documento == 'F' || documento == 'C')
                {
                    if (cmd[1] == '2' && cmd[2] >= '0' && cmd[2] <= '4')
                    {
                        decimal impuesto = Math.Round(Math.Min(monto, Math.Max(porPagar - igtf, 0)) * TasaIgtf() / 100m, 2, MidpointRounding.AwayFromZero);
                        igtf += impuesto;
                        porPagar += impuesto;
                    }
                    porPagar -= monto;
                }
                return true;
            }
            if (cmd[0] == '1' && cmd.Length == 3)
            {
                if (documento == 'F')
                    Dispositivo.Sumar(Nombre + ".factura", 1);
                else if (documento == 'C')
                    Dispositivo.Sumar(Nombre + ".nc", 1);
                if (documento != 'N')
                {
                    documento = ' ';
                    porPagar = igtf = 0;
                }
                return true;
            }
            return false;
        }

        private bool Renglon(string cmd, int prefijo, char tipo, char tasa)
        {
            Tuple<int, int> precio = Ancho(0), cantidad = Ancho(1);
            int largo = precio.Item1 + precio.Item2 + cantidad.Item1 + cantidad.Item2;
            decimal p, c;
            if (cmd.Length < prefijo + largo || (documento != ' ' && documento != tipo)
                || !Digitos(cmd.Substring(prefijo, precio.Item1 + precio.Item2), precio.Item1, precio.Item2, out p)
                || !Digitos(cmd.Substring(prefijo + precio.Item1 + precio.Item2, cantidad.Item1 + cantidad.Item2), cantidad.Item1, cantidad.Item2, out c))
                return false;
            documento = tipo;
            ultimoRenglon = p * c * (1 + Tasa(tasa) / 100m);
            porPagar += ultimoRenglon;
            return true;
        }

        /// <summary>"p-"/"p+" and a percentage (2+2 digits): on the item just sent, else on the
        /// subtotal.</summary>
        private bool Ajuste(string cmd)
        {
            decimal porcentaje;
            if (!Digitos(cmd.Substring(2), 2, 2, out porcentaje))
                return false;
            bool sobreRenglon = anterior.Length > 0 && "!\"# d¡¢£\u00A0".IndexOf(anterior[0]) >= 0;
            decimal monto = (sobreRenglon ? ultimoRenglon : porPagar) * porcentaje / 100m;
            porPagar += cmd[1] == '+' ? monto : -monto;
            return true;
        }

        /// <summary>"RF"/"RC" and a range of two 7-digit numbers, which must be documents already
        /// printed.</summary>
        private bool Reimpresion(string cmd)
        {
            long desde, hasta;
            long ultimo = Dispositivo.Leer(Nombre + (cmd[1] == 'F' ? ".factura" : ".nc"), 0);
            return cmd.Length == 16 && long.TryParse(cmd.Substring(2, 7), out desde) && long.TryParse(cmd.Substring(9, 7), out hasta)
                && desde >= 1 && desde <= hasta && hasta <= ultimo;
        }

        private static decimal Tasa(char prefijo)
        {
            switch (prefijo)
            {
                case '!': return Dispositivo.Leer(Nombre + ".tasa1", 1600) / 100m;
                case '"': return Dispositivo.Leer(Nombre + ".tasa2", 800) / 100m;
                case '#': return Dispositivo.Leer(Nombre + ".tasa3", 2200) / 100m;
                default: return 0;
            }
        }

        private static decimal TasaIgtf()
        {
            return Dispositivo.Leer(Nombre + ".tasaigtf", 300) / 100m;
        }

        /// <summary>Integer and decimal digits of the price (0), quantity (1) and payment (2)
        /// fields, by system flag 21.</summary>
        private static Tuple<int, int> Ancho(int campo)
        {
            long flag = Dispositivo.Leer(Nombre + ".flag21", 0);
            if (campo == 1)
                return flag == 30 ? Tuple.Create(14, 3) : Tuple.Create(5, 3);
            if (campo == 2)
                return flag == 30 ? Tuple.Create(15, 2) : Tuple.Create(10, 2);
            switch (flag)
            {
                case 1: return Tuple.Create(7, 3);
                case 2: return Tuple.Create(6, 4);
                case 11: return Tuple.Create(11, 1);
                case 12: return Tuple.Create(12, 0);
                case 30: return Tuple.Create(14, 2);
                default: return Tuple.Create(8, 2);
            }
        }

        private static bool Digitos(string texto, int entera, int decimales, out decimal valor)
        {
            valor = 0;
            if (texto.Length != entera + decimales || !texto.All(char.IsDigit))
                return false;
            valor = decimal.Parse(texto, CultureInfo.InvariantCulture) / (decimal)Math.Pow(10, decimales);
            return true;
        }
    }
}
