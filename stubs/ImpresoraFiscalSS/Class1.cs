// Stand-in for ImpresoraFiscalSS.Class1, the vendor library through which the pnpdll printer
// drivers print returned lines and comment text (not the vendor's code): it builds each command
// from its arguments, writes it to the device journal and answers as a healthy printer with
// "<command>,<sequence>,<status>", status 200 when the command is taken and 400 when it is refused.
// A returned line ("m") comes off the total of the invoice open on the pnpdll stand-in, which this
// one shares through the state file.
using System;
using System.Globalization;
using Stubs;

namespace ImpresoraFiscalSS
{
    public class Class1
    {
        private const string Nombre = "ImpresoraFiscalSS";

        /// <summary>Prints an item line: type, description, rate (hundredths of a percent, as
        /// pnpdll takes it), quantity and unit price.</summary>
        public string Item_Fiscal(string tipo, string descripcion, string tasa, double cantidad, double precio)
        {
            string comando = tipo + "|" + descripcion + "|" + tasa + "|"
                + cantidad.ToString("0.000", CultureInfo.InvariantCulture) + "|"
                + precio.ToString("0.00", CultureInfo.InvariantCulture);
            double iva = 0;
            bool valido = !string.IsNullOrEmpty(descripcion) && cantidad > 0 && precio >= 0
                && double.TryParse(tasa, NumberStyles.None, CultureInfo.InvariantCulture, out iva);
            // pnpdll keeps the open document's total in ten-thousandths, the line's tax included.
            if (valido && tipo == "m")
                Dispositivo.Sumar("pnpdll.total", -(long)Math.Round(cantidad * precio * (10000 + iva), MidpointRounding.AwayFromZero));
            return Enviar("Item_Fiscal", comando, valido);
        }

        /// <summary>Prints a line of fiscal text.</summary>
        public string Texto_Fiscal(string texto)
        {
            return Enviar("Texto_Fiscal", texto, !string.IsNullOrEmpty(texto));
        }

        private static string Enviar(string nombre, string comando, bool valido)
        {
            long secuencia = Dispositivo.Sumar(Nombre + ".secuencia", 1);
            string respuesta = nombre + "," + secuencia + "," + (valido ? "200" : "400");
            Dispositivo.Diario(Nombre, nombre + " " + comando + " = " + respuesta);
            return respuesta;
        }
    }
}
