// Stand-in helper shared by the AxHost stand-ins of the printers' ActiveX controls (not a vendor
// class): Mono's AxHost creates no ActiveX object, so the stand-in answers as a healthy, idle
// printer itself, with one journal line per command and the counters in the state file.
using System.Windows.Forms;

namespace Stubs
{
    public abstract class ControlFiscal : AxHost
    {
        protected readonly string D;
        private readonly string tipoFactura;
        protected string documento = "";

        /// <param name="dispositivo">Journal prefix and state key prefix.</param>
        /// <param name="tipoFactura">Document type that AbrirCF gives an invoice ("D" is a credit note).</param>
        protected ControlFiscal(string dispositivo, string tipoFactura) : base("00000000-0000-0000-0000-000000000000")
        {
            D = dispositivo;
            this.tipoFactura = tipoFactura;
        }

        protected bool Orden(string texto)
        {
            Dispositivo.Diario(D, texto);
            return true;
        }

        private short nPuerto;
        public short NPuerto
        {
            get { return nPuerto; }
            set { nPuerto = value; Orden("NPuerto " + value); }
        }

        public bool CerrarCF()
        {
            if (documento == tipoFactura) Dispositivo.Sumar(D + ".factura", 1);
            if (documento == "D") Dispositivo.Sumar(D + ".notacredito", 1);
            documento = "";
            return Orden("CerrarCF");
        }

        public bool CancelaCF()
        {
            documento = "";
            return Orden("CancelaCF");
        }

        public bool CierreDiario(ref string tipo)
        {
            if (tipo == "Z") Dispositivo.Sumar(D + ".z", 1);
            return Orden("CierreDiario " + tipo);
        }
    }
}
