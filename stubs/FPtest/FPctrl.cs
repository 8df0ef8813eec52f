// Stand-in (not the vendor's library) for the static class FPtest.FPctrl that the BMCCAMEL driver
// uses to reach its fiscal printer. It keeps only the members BMCCAMEL calls and answers as a
// healthy, idle printer: 1 for a command done, 0 (error 80, or 92 for an unknown command) for one the
// printer refuses (a line with zero quantity, or a line, discount, subtotal or payment with no
// document of its kind open). Its journal has one line per call; the state file keeps the last
// invoice, credit note, non-fiscal document, X and Z report numbers, the serial and the open document.
using System;
using System.Globalization;
using System.IO;
using Stubs;

namespace FPtest
{
    public static class FPctrl
    {
        private const string Nombre = "FPctrl";
        private const long Ninguno = 0, Factura = 1, NotaDeCredito = 2, NoFiscal = 3;

        public static bool OpenFpctrl(string puerto)
        {
            Dispositivo.Diario(Nombre, "OpenFpctrl " + puerto);
            return true;
        }

        public static bool CloseFpctrl()
        {
            Dispositivo.Diario(Nombre, "CloseFpctrl");
            return true;
        }

        public static int CheckFprinter()
        {
            Dispositivo.Diario(Nombre, "CheckFprinter");
            return 1;
        }

        public static int SendCmd(ref int status, ref int error, string cmd)
        {
            Dispositivo.Diario(Nombre, "SendCmd " + cmd);
            error = Ejecutar(cmd);
            status = (int)Dispositivo.Leer("fpctrl.documento", Ninguno);
            return error == 0 ? 1 : 0;
        }

        /// <summary>Writes the report asked for (only "S1", the status, one value a line) to the file.</summary>
        public static int UploadReportCmd(ref int status, ref int error, string cmd, string archivo)
        {
            Dispositivo.Diario(Nombre, "UploadReportCmd " + cmd + " " + archivo);
            status = (int)Dispositivo.Leer("fpctrl.documento", Ninguno);
            if (cmd != "S1")
            {
                error = 92;
                return 0;
            }
            DateTime ahora = DateTime.Now;
            File.WriteAllLines(archivo, new[]
            {
                "S1",
                status.ToString(),
                Dispositivo.Leer("fpctrl.factura", 0).ToString("00000000"),
                Dispositivo.Leer("fpctrl.nc", 0).ToString("00000000"),
                Dispositivo.Leer("fpctrl.nofiscal", 0).ToString("00000000"),
                Dispositivo.Leer("fpctrl.x", 0).ToString("0000"),
                Dispositivo.Leer("fpctrl.z", 0).ToString("0000"),
                ahora.ToString("dd-MM-yyyy", CultureInfo.InvariantCulture),
                ahora.ToString("HH:mm:ss", CultureInfo.InvariantCulture),
                "BMC" + Dispositivo.Leer("fpctrl.serial", 1000001).ToString("0000000"),
            });
            error = 0;
            return 1;
        }

        /// <summary>Does the command on the printer's state; 0 when done, else the error code.</summary>
        private static int Ejecutar(string cmd)
        {
            long documento = Dispositivo.Leer("fpctrl.documento", Ninguno);
            if (cmd.Length > 18 && "¡¢£".IndexOf(cmd[0]) >= 0 && documento != Factura)
                return 80;
            if (cmd.Length > 18 && "!\"# ¡¢£".IndexOf(cmd[0]) >= 0)
                return Renglon(cmd.Substring(1), Factura, documento);
            if (cmd.Length > 19 && cmd[0] == 'd' && cmd[1] >= '0' && cmd[1] <= '3')
                return Renglon(cmd.Substring(2), NotaDeCredito, documento);
            if (cmd.StartsWith("p-") || cmd.StartsWith("p+") || cmd.StartsWith("ð-") || cmd == "3")
                return documento == Factura || documento == NotaDeCredito ? 0 : 80;
            if ((cmd.Length == 3 && cmd[0] == '1') || (cmd.Length == 15 && cmd[0] == 'f'))
            {
                // A payment in full closes the open invoice or credit note.
                if (documento != Factura && documento != NotaDeCredito)
                    return 80;
                Dispositivo.Sumar(documento == Factura ? "fpctrl.factura" : "fpctrl.nc", 1);
                Dispositivo.Guardar("fpctrl.documento", Ninguno);
                return 0;
            }
            if (cmd.StartsWith("800"))
            {
                if (documento != Ninguno && documento != NoFiscal)
                    return 80;
                Dispositivo.Guardar("fpctrl.documento", NoFiscal);
                return 0;
            }
            if (cmd.StartsWith("810"))
            {
                if (documento != Ninguno && documento != NoFiscal)
                    return 80;
                Dispositivo.Sumar("fpctrl.nofiscal", 1);
                Dispositivo.Guardar("fpctrl.documento", Ninguno);
                return 0;
            }
            if (cmd == "7")
            {
                Dispositivo.Guardar("fpctrl.documento", Ninguno);
                return 0;
            }
            if (cmd == "I0X" || cmd == "I0Z")
            {
                if (documento != Ninguno)
                    return 80;
                Dispositivo.Sumar(cmd == "I0Z" ? "fpctrl.z" : "fpctrl.x", 1);
                return 0;
            }
            if (cmd.StartsWith("i") || cmd.StartsWith("@") || cmd == "0" || cmd == "e" || cmd == "201000000003000")
                return 0;
            return 92;
        }

        /// <summary>A line: 10 digits of price, 8 of quantity, then the description.</summary>
        private static int Renglon(string resto, long tipo, long documento)
        {
            long precio, cantidad;
            if (!long.TryParse(resto.Substring(0, 10), out precio) || !long.TryParse(resto.Substring(10, 8), out cantidad) || cantidad == 0)
                return 80;
            if (documento == Ninguno)
                Dispositivo.Guardar("fpctrl.documento", tipo);
            else if (documento != tipo)
                return 80;
            return 0;
        }
    }
}
