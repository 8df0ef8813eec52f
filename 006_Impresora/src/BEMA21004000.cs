/*
 * Stands in for a printer in the Impresora hierarchy without talking to any device: each override
 * returns a fixed value, so no port, DLL or database is touched. Print steps such as headers,
 * lines, returns, reports and non-fiscal documents answer false or an empty string. The two
 * partial-close entry points both funnel into CierreFacturaParcialInterno, which answers true. The
 * capability queries advertise line, global-discount and global-surcharge support, a non-fiscal
 * comment type and three quantity decimals.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using ImpresoraFiscalSS;
using System.IO.Ports;
using System.Data.SQLite;

namespace Impresora
{
    /// <summary>
    /// Every member overrides an abstract one of Impresora and returns a constant.
    /// </summary>
    public class BEMA21004000 : Impresora
    {
        #region Methods abstract implemented

        /// <summary>
        /// Reports failure without printing anything, so a caller checking the result sees the
        /// invoice header as not opened.
        /// </summary>
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit)
        {
            return false;
        }

        /// <summary>
        /// Longer overload with document-type fields; it ignores them and returns false the same
        /// way.
        /// </summary>
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string tipo, string ncf, string exonerado)
        {
            return false;
        }

        /// <summary>
        /// Fixed model string; it does not come from the device.
        /// </summary>
        public override string Modelo()
        {
            return "BEMATECH";
        }


        public override string Modelo2()
        {
            return "TEst";
        }

        public override bool ReporteX()
        {
            return false;
        }

        public override bool RenglonesFactura(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, decimal montoDescuento, Dictionary<string, string> ComandoAux)
        {
            return false;
        }

        /// <summary>
        /// Both partial-close overloads pass an empty footer to the internal close and return its
        /// result.
        /// </summary>
        public override bool CierreFacturaParcial3085(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
        }

        public override bool CierreFacturaParcial(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
        }

        /// <summary>
        /// Returns true for any discount or surcharge, so callers see the subtotal step succeed
        /// even though nothing is sent.
        /// </summary>
        public override bool CierreFacturaParcialInterno(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo, string MensajeFooter)
        {
            return true;
        }

        /// <summary>
        /// Returns 0 whatever payments are given in formPago.
        /// </summary>
        public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<string, decimal> formPago)
        {
            return 0;
        }

        public override bool DevuelveRenglon(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento)
        {
            return false;
        }

        /// <summary>
        /// Capability flags: line discount, global discount and global surcharge are reported as
        /// supported, partial returns are not.
        /// </summary>
        public override bool PermiteDescRenglon()
        {
            return true;
        }

        public override bool PermiteDescGlobal()
        {
            return true;
        }

        public override bool CapacidadDevuelveRparcial()
        {
            return false;
        }

        public override bool PermiteRecargoGlobal()
        {
            return true;
        }

        /// <summary>
        /// No line comments and no final comment are reported, so callers that check these flags
        /// skip RenglonesComentario and imprimeComentarioFinal.
        /// </summary>
        public override bool ManejaComentario()
        {
            return false;
        }

        public override bool ManejaComentarioFinal()
        {
            return false;
        }

        public override short TipoComentarioRenglon()
        {
            return 3;//es de tipo NO FISCAL!
        }

        /// <summary>
        /// Reprinting by fiscal number answers true, while ReimprimeFactura and
        /// ReimprimeNotaDeCredito below answer false.
        /// </summary>
        public override bool ReimprimirFactura(string sNumeroFiscal)
        {
            return true;
        }

        public override bool ReimprimirNotaDeCredito(string sNumeroFiscal)
        {
            return true;
        }


        public override bool ReimprimeFactura()
        {
            return false;
        }

        public override bool ReimprimeNotaDeCredito()
        {
            return false;
        }

        public override bool Permite100x100DescRenglon()
        {
            return false;
        }


        /// <summary>
        /// Quantities are declared with three decimal places.
        /// </summary>
        public override int DecimalesCantidad()
        {
            return 3;
        }

        /// <summary>
        /// Running total is always reported as an empty string.
        /// </summary>
        public override string TotalFactEnCurso()
        {
            return "";
        }

        public override bool ReporteZ()
        {
            return false;
        }

        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol)
        {
            return false;
        }

        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol, string tipo, string ncf, string ncf_afec, string exonerado, string Nfac_afec)
        {
            return false;
        }

        public override bool RenglonesDevolucion(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, Dictionary<string, string> ComandoAux)
        {
            return false;
        }

        /// <summary>
        /// Partial close of a return answers true, unlike the other return steps, which answer
        /// false.
        /// </summary>
        public override bool CierreDevolucionParcial(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo)
        {
            return true;
        }

        public override bool CierreDevolucion(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto)
        {
            return false;
        }

        public override bool AnularFactura()
        {
            return false;
        }

        public override bool LimpiaBuffer()
        {
            return false;
        }

        public override bool AbreDocumentoNOFiscal()
        {
            return false;
        }

        public override bool RenglonDocumentoNOFiscal(string linea)
        {
            return false;
        }

        public override bool CierreDocumentoNOFiscal(string linea)
        {
            return false;
        }

        public override bool RenglonesComentario(string linea)
        {
            return false;
        }

        /// <summary>
        /// Does nothing with the comment or the cashier fields.
        /// </summary>
        public override void imprimeComentarioFinal(string comentario, string vendedor, string turno, string num_fac, string caja, string sucursal, string supervisor, string items)
        {
        }

        public override bool AbrirGaveta()
        {
            return false;
        }

        /// <summary>
        /// Connection test always fails, since no device is opened.
        /// </summary>
        public override bool ProbarConexion()
        {
            return false;
        }

        /// <summary>
        /// The counters and the serial and mode queries return empty strings instead of reading the
        /// device.
        /// </summary>
        public override string UltimoZ()
        {
            return "";
        }

        public override string UltimaFactura()
        {
            return "";
        }

        public override string UltimaNC()
        {
            return "";
        }

        public override string SerialImpre()
        {
            return "";
        }

        public override string ModoImpre()
        {
            return "";
        }

        /// <summary>
        /// Reports no error state, and MensajeError below returns an empty array rather than null.
        /// </summary>
        public override bool ErrorEstatus()
        {
            return false;
        }

        public override string[] MensajeError()
        {
            return new string[0];
        }
        #endregion
    }
}
