// Stand-in (not the vendor's code) for AxVMAXOCX.AxVMAX, the AxHost wrapper of the VMAX ActiveX
// control that drives the Elepos Vmax fiscal printer for EleposImpre and FrmImpresoraOCX.
// Mono's AxHost creates no ActiveX object, so this class answers as a healthy, idle printer itself:
// one journal line per command, counters in the state file through Stubs.Dispositivo. Quantities
// come in thousandths, amounts in hundredths, rates as letters; a line with imprime 0 is one taken
// back, and comes off the document's total.
using System.Globalization;
using Stubs;

namespace AxVMAXOCX
{
    public class AxVMAX : ControlFiscal
    {
        public AxVMAX() : base("vmax", "1")
        {
        }

        public bool AbrirPuerto()
        {
            return Orden("AbrirPuerto COM" + NPuerto);
        }

        public bool LeeDatosFiscales()
        {
            return Orden("LeeDatosFiscales");
        }

        public string Serial
        {
            get { Orden("Serial"); return "VMX" + Dispositivo.Leer(D + ".serial", 1000001).ToString("D7"); }
        }

        public string UltimoCFAbierto
        {
            get { Orden("UltimoCFAbierto"); return Dispositivo.Leer(D + ".factura", 0).ToString("D8"); }
        }

        public string UltimaNCAbierta
        {
            get { Orden("UltimaNCAbierta"); return Dispositivo.Leer(D + ".notacredito", 0).ToString("D8"); }
        }

        /// <summary>Number of the last Z report, as the last LeeZ read it.</summary>
        public string rNumZ { get; private set; }

        public bool LeeZ(ref string numero)
        {
            numero = rNumZ = Dispositivo.Leer(D + ".z", 0).ToString("D4");
            return Orden("LeeZ");
        }

        public bool AbrirCF(ref string cliente, ref string rif, ref string tipo, ref string factura, ref string serial, ref string fecha, ref string hora)
        {
            documento = tipo;
            return Orden("AbrirCF " + string.Join("|", cliente, rif, tipo, factura, serial, fecha, hora));
        }

        /// <summary>The rate in percent of a rate letter (exempt, general, reduced, additional); -1 for any other.</summary>
        private static decimal Tasa(string letra)
        {
            return letra == "E" ? 0 : letra == "G" ? 16 : letra == "R" ? 8 : letra == "A" ? 31 : -1;
        }

        private static decimal Numero(string digitos, int divisor)
        {
            return decimal.Parse(digitos, CultureInfo.InvariantCulture) / divisor;
        }

        public bool Item(ref string descripcion, ref string cantidad, ref string precio, ref string tasa, ref short imprime)
        {
            return Renglon("Item " + string.Join("|", descripcion, cantidad, precio, tasa, imprime),
                (imprime == 0 ? -1 : 1) * Numero(cantidad, 1000) * Numero(precio, 100), Tasa(tasa));
        }

        public bool ItemDev(ref string descripcion, ref string cantidad, ref string precio, ref string tasa, ref short imprime)
        {
            return Renglon("ItemDev " + string.Join("|", descripcion, cantidad, precio, tasa, imprime), Numero(cantidad, 1000) * Numero(precio, 100), Tasa(tasa));
        }

        public bool ItemDesc(ref string descripcion, ref string monto, ref string tasa, ref short anula)
        {
            return Renglon("ItemDesc " + string.Join("|", descripcion, monto, tasa, anula), -Numero(monto, 100), Tasa(tasa));
        }

        public bool DescuentoCF(ref string descripcion, ref string montoE, ref string montoG, ref string montoR, ref string montoA)
        {
            Sumar(-Numero(montoE, 100), Tasa("E"));
            Sumar(-Numero(montoG, 100), Tasa("G"));
            Sumar(-Numero(montoR, 100), Tasa("R"));
            Sumar(-Numero(montoA, 100), Tasa("A"));
            return Orden("DescuentoCF " + string.Join("|", descripcion, montoE, montoG, montoR, montoA));
        }

        public bool SubTotal()
        {
            return Orden("SubTotal");
        }

        public bool PagoCF(ref string descripcion, ref string monto, ref short tipo)
        {
            return Orden("PagoCF " + string.Join("|", descripcion, monto, tipo));
        }

        public bool AbrirDNF()
        {
            return Orden("AbrirDNF");
        }

        public bool TextoDNF(ref string texto)
        {
            return Orden("TextoDNF " + texto);
        }

        public bool CerrarDNF()
        {
            return Orden("CerrarDNF");
        }
    }
}
