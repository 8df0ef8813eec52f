// Stand-in helper shared by the AxHost stand-ins of the printers' ActiveX controls (not a vendor
// class): Mono's AxHost creates no ActiveX object, so the stand-in answers as a healthy, idle
// printer itself, with one journal line per command and the counters in the state file; the open
// document's total, its lines' tax included, is kept in memory and journalled when it is closed.
using System;
using System.Globalization;
using System.Windows.Forms;

namespace Stubs
{
    public abstract class ControlFiscal : AxHost
    {
        protected readonly string D;
        private readonly string tipoFactura;
        protected string documento = "";
        protected decimal total;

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

        /// <summary>Adds an amount, with its tax at tasa percent, to the open document's total (a
        /// negative amount takes it off).</summary>
        protected void Sumar(decimal monto, decimal tasa)
        {
            total += Math.Round(monto * (100 + tasa) / 100, 2, MidpointRounding.AwayFromZero);
        }

        /// <summary>Journals a line and adds its amount to the total; a line at a rate the printer
        /// lacks (tasa below 0) is refused.</summary>
        protected bool Renglon(string texto, decimal monto, decimal tasa)
        {
            if (tasa < 0)
                return !Orden(texto + " (rechazado)");
            Sumar(monto, tasa);
            return Orden(texto);
        }

        private short nPuerto;
        public short NPuerto
        {
            get { return nPuerto; }
            set { nPuerto = value; Orden("NPuerto " + value); }
        }

        public bool CerrarCF()
        {
            string cerrado = documento == "" ? "" : " (total " + total.ToString("0.00", CultureInfo.InvariantCulture) + ")";
            if (documento == tipoFactura) Dispositivo.Sumar(D + ".factura", 1);
            if (documento == "D") Dispositivo.Sumar(D + ".notacredito", 1);
            documento = "";
            total = 0;
            return Orden("CerrarCF" + cerrado);
        }

        public bool CancelaCF()
        {
            documento = "";
            total = 0;
            return Orden("CancelaCF");
        }

        public bool CierreDiario(ref string tipo)
        {
            if (tipo == "Z") Dispositivo.Sumar(D + ".z", 1);
            return Orden("CierreDiario " + tipo);
        }
    }
}
