/*
 * Builds a form hosting three ActiveX controls; EncabezadoFactura trims the client name and RIF,
 * then opens a "FACT" document on axTM2001 through AbrirCF, returning its outcome and keeping it
 * in resp.
 */
using System;
using AxVMAXOCX;
using VmaxComVe;

namespace Impresora
{
	public partial class FrmImpresoraOCX : System.Windows.Forms.Form
	{
        public bool resp;

		public FrmImpresoraOCX()
		{
			//
			// Necesario para admitir el Diseñador de Windows Forms   
			//      
			InitializeComponent();
			// Must follow InitializeComponent, which creates the private control; the public field
			// then refers to that same instance.
			axMivolixFPHostControl = axMivolixFPHostControl1;
		}
        public bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono,
           string Nfact_profit)
        {
           
            // Truncates to the first 38 characters, e.g. a 45-character name keeps characters
            // 0–37.
            if (cliente.Length > 38) cliente = cliente.Substring(0, 38);
            if (rif.Length > 12) rif = rif.Substring(0, 12);

            string Tipo_Documento = "FACT";
            string Nomb3 = "";
            string Nomb4 = "";

            Object state = axTM2001.OcxState;

            bool result = axTM2001.ObtenerSerial();

            // All arguments are passed by ref, so the control may change these locals.
            resp = axTM2001.AbrirCF(ref cliente, ref rif, ref Tipo_Documento,
                ref Nfact_profit, ref telefono, ref Nomb3,
                ref Nomb4);

            return resp;
        }
        }
}
