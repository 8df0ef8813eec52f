// Stand-in (not the vendor's code) for AxTM_FISCAL.AxTM200, the AxHost wrapper of the TM_FISCAL
// ActiveX control that drives the PNP PF220 fiscal printer for MivolixPF220ocx and FrmImpresoraOCX.
// Mono's AxHost creates no ActiveX object, so this class answers as a healthy, idle printer itself:
// one journal line per command, counters in the state file through Stubs.Dispositivo. Quantities,
// prices and the discount factor come in the host's culture, rates in percent; a line with ajuste
// -1 is one taken back, and comes off the document's total.
using System;
using Stubs;

namespace AxTM_FISCAL
{
    public class AxTM200 : ControlFiscal
    {
        public AxTM200() : base("tm200", "FACT")
        {
        }

        /// <summary>Replies of the last ObtenerSerial (Resp_3, the serial) and Status "N"
        /// (Resp_10 last invoice, Resp_12 last Z, EstadoFiscal_1 last credit note).</summary>
        public string Resp_3 { get; private set; }
        public string Resp_10 { get; private set; }
        public string Resp_12 { get; private set; }
        public int EstadoFiscal_1 { get; private set; }

        public bool ObtenerSerial()
        {
            Resp_3 = "PF2" + Dispositivo.Leer(D + ".serial", 2200001).ToString("D7");
            return Orden("ObtenerSerial");
        }

        public bool Status(ref string tipo)
        {
            Resp_10 = Dispositivo.Leer(D + ".factura", 0).ToString("D8");
            Resp_12 = Dispositivo.Leer(D + ".z", 0).ToString("D4");
            EstadoFiscal_1 = (int)Dispositivo.Leer(D + ".notacredito", 0);
            return Orden("Status " + tipo);
        }

        public bool AbrirCF(ref string nombre, ref string rif, ref string tipoDocumento, ref string factura, ref string serial, ref string dato6, ref string dato7)
        {
            documento = tipoDocumento;
            return Orden("AbrirCF " + string.Join("|", nombre, rif, tipoDocumento, factura, serial, dato6, dato7));
        }

        public bool Item(ref string descripcion, ref short operacion, ref string cantidad, ref string monto, ref string tasa, ref short ajuste)
        {
            decimal iva;
            return Renglon("Item " + string.Join("|", descripcion, operacion, cantidad, monto, tasa, ajuste),
                (ajuste == -1 ? -1 : 1) * decimal.Parse(cantidad) * decimal.Parse(monto), decimal.TryParse(tasa, out iva) ? iva : -1);
        }

        public bool ExtraItem(ref string linea, ref short bloque)
        {
            return Orden("ExtraItem " + linea + "|" + bloque);
        }

        public bool DescuentoCF(ref string factor)
        {
            total = Math.Round(total * decimal.Parse(factor), 2, MidpointRounding.AwayFromZero);
            return Orden("DescuentoCF " + factor);
        }

        public bool CerrarCF_Parcial()
        {
            return Orden("CerrarCF_Parcial");
        }
    }
}
