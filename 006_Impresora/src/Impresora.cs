/*
 * Defines the contract that a fiscal printer driver fills in: abstract methods for headers, lines,
 * discounts, closings, reports, queries and capability flags, plus virtual defaults a driver may
 * override. The IGTF overloads of the closing methods refuse any positive base and otherwise
 * forward to the abstract closings, so a driver that does not override them needs no IGTF
 * handling. Shared helpers convert decimals to and from fixed-width digit strings and format
 * amounts with comma decimals.
 */
using System;
using System.Collections.Generic;
using System.Globalization;

namespace Impresora
{
    public abstract class Impresora
    {
        public Dictionary<string, string> NombresImpresoras;

        /// <summary>
        /// Static map shared by all drivers from a two-digit payment code to a display name. The
        /// codes are not contiguous (no 01, 08 or 10 to 15), so reading a missing code with the
        /// indexer throws KeyNotFoundException.
        /// </summary>
        public static Dictionary<string, string> dicformasDePago = new Dictionary<string, string>()
        {
            { "02", "Efectivo" },
            { "03", "ValeAlim" },
            { "04", "Deposito" },
            { "05", "Cheque" },
            { "06", "Transferencia" },
            { "07", "NCR" },
            { "09", "Tarjeta" },
            { "16", "Tarjeta Divisas 2" },
            { "17", "Efectivo Divisas 2" },
            { "18", "Tarjeta Divisas" },
            { "19", "Efectivo Divisas" },
            { "20", "Divisas" },
            { "21", "Trans Divisas" },
            { "22", "Divisas 2" },
            { "23", "Trans Divisas 2" }
        };

        protected Impresora()
        {
        }

        public abstract string Modelo();
        public abstract string Modelo2();
        public abstract bool ReporteZ();
        public abstract bool ReporteX();
        public abstract bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit);
        public abstract bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string tipo, string ncf, string exonerado);
        public abstract bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol);
        public abstract bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol, string tipo, string ncf, string ncf_afec, string exonerado, string Nfac_afec);
        public abstract bool RenglonesFactura(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, decimal montoDescuento, Dictionary<string, string> ComandoAux);
        public abstract bool RenglonesDevolucion(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, Dictionary<string, string> ComandoAux);
        public abstract bool CierreFacturaParcial(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo);
        public abstract bool CierreFacturaParcial3085(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo);
        public abstract bool CierreFacturaParcialInterno(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo, string MensajeFooter);
        public abstract int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPagado, Dictionary<string, decimal> formPago);
        public abstract bool CierreDevolucion(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto);
        public abstract bool DevuelveRenglon(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento);
        public abstract bool LimpiaBuffer();
        public abstract bool AnularFactura();
        public abstract bool AbreDocumentoNOFiscal();
        public abstract bool RenglonDocumentoNOFiscal(string linea);
        public abstract bool CierreDocumentoNOFiscal(string linea);
        public abstract string UltimoZ();
        public abstract string UltimaFactura();
        public abstract string SerialImpre();
        public abstract string ModoImpre();
        public abstract string TotalFactEnCurso();
        public abstract bool ProbarConexion();
        public abstract bool AbrirGaveta();
        public abstract bool RenglonesComentario(string linea);
        public abstract void imprimeComentarioFinal(string comentario, string vendedor, string turno, string num_fac, string caja, string sucursal, string supervisor, string items);
        public abstract bool CierreDevolucionParcial(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo);
        public abstract string[] MensajeError();
        public abstract bool ErrorEstatus();
        public abstract short TipoComentarioRenglon();
        public abstract string UltimaNC();
        public abstract bool ReimprimirFactura(string sNumeroFiscal);
        public abstract bool ReimprimirNotaDeCredito(string sNumeroFiscal);
        public abstract bool ManejaComentario();
        public abstract bool ManejaComentarioFinal();
        public abstract bool PermiteRecargoGlobal();
        public abstract bool PermiteDescRenglon();
        public abstract bool PermiteDescGlobal();
        public abstract bool CapacidadDevuelveRparcial();
        public abstract bool ReimprimeFactura();
        public abstract bool ReimprimeNotaDeCredito();
        public abstract bool Permite100x100DescRenglon();
        public abstract int DecimalesCantidad();

        /// <summary>
        /// Returns 0 without printing when pBaseIGTF is positive; otherwise it delegates to the
        /// abstract CierreFacturaFinal and passes its result through.
        /// </summary>
        public virtual int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPagado, Dictionary<string, decimal> formPago, decimal pBaseIGTF)
        {
            if (pBaseIGTF > 0)
                return 0;
            return CierreFacturaFinal(tipo, telef, direc, vendedor, turno, num_fac, caja, sucursal, cajero, totalItems, vuelto, totalPagado, formPago);
        }

        /// <summary>
        /// Returns false without printing when biIGTF is positive; otherwise it forwards to the
        /// abstract CierreDevolucion.
        /// </summary>
        public virtual bool CierreDevolucion(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal biIGTF)
        {
            if (biIGTF > 0)
                return false;
            return CierreDevolucion(tipo, telef, direc, vendedor, turno, num_fac, caja, sucursal, cajero, totalItems, vuelto);
        }

        /// <summary>
        /// The default false matches the IGTF overloads above, which refuse any positive base.
        /// </summary>
        public virtual bool manejaIGTF()
        {
            return false;
        }

        public virtual string validarTasas(Dictionary<string, decimal> pTasasImpuestos)
        {
            return string.Empty;
        }

        public virtual void cargarConfiguracionImpresora()
        {
        }

        /// <summary>
        /// Default comment line length of 120 for drivers that do not override it.
        /// </summary>
        public virtual short LargoComentReng
        {
            get { return 120; }
        }

        /// <summary>
        /// The shorter return header overload reports failure unless a driver overrides it.
        /// </summary>
        public virtual bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial)
        {
            return false;
        }

        public virtual bool manejaNDB()
        {
            return false;
        }

        public virtual string UltimaNDB()
        {
            return string.Empty;
        }

        public virtual bool manejaComentarioGlobal()
        {
            return false;
        }

        public virtual void imprimeComentarioGlobal(string comentario)
        {
        }

        /// <summary>
        /// Splits the value into integer and fractional parts, scales the fraction by 10 to the
        /// power pDecimal and truncates it, then zero-pads each part. For example, 123.456 with
        /// pEntera 5 and pDecimal 2 gives "00123" and 45, so "0012345". With pDecimal 0, only the
        /// integer digits are returned; padding never shortens an integer part longer than pEntera.
        /// </summary>
        public virtual string DecimalToStringPrint(decimal pNumDec, int pEntera, int pDecimal)
        {
            string resultado = string.Empty;
            long parteEntera = (long)decimal.Truncate(pNumDec);
            long factor = (long)Math.Pow(10, pDecimal);
            long parteDecimal = (long)((pNumDec - parteEntera) * factor);

            string formato = "D" + pEntera.ToString().Trim();
            resultado += parteEntera.ToString(formato);
            if (pDecimal > 0)
            {
                formato = "D" + pDecimal.ToString().Trim();
                resultado += parteDecimal.ToString(formato);
            }
            return resultado;
        }

        /// <summary>
        /// Reverses DecimalToStringPrint: "0012345" with 5 and 2 gives 123 plus 45 / 100 = 123.45.
        /// The division is done in decimal, so no precision is lost. The string must hold at least
        /// pEntera + pDecimal digit characters, or Substring or long.Parse throws.
        /// </summary>
        public virtual decimal StringToDecimal(string pStringDec, int pEntera, int pDecimal)
        {
            decimal resultado = 0;
            resultado = long.Parse(pStringDec.Substring(0, pEntera));
            decimal parteDecimal = pDecimal > 0 ? long.Parse(pStringDec.Substring(pEntera, pDecimal)) : 0;
            parteDecimal /= (long)Math.Pow(10, pDecimal);
            resultado += parteDecimal;
            return resultado;
        }

        /// <summary>
        /// Forces comma decimals and dot grouping regardless of the es-ES defaults. For example,
        /// 1234.5 gives "1.234,50", and the two integer placeholders make 5 come out as "05,00".
        /// </summary>
        public virtual string FormatDecimalToCultureInfo(decimal montoDecimal)
        {
            CultureInfo cultura = new CultureInfo("es-ES");
            cultura.NumberFormat.NumberDecimalSeparator = ",";
            cultura.NumberFormat.NumberGroupSeparator = ".";
            return montoDecimal.ToString("0,0.00", cultura);
        }
    }
}
