/*
 * Drives a fiscal printer through a VmaxComVe.VmaxComClass object to carry out the Impresora base
 * class's sales invoices, returns (credit notes), non-fiscal documents, reports and status
 * queries. A document goes through three stages. A header method opens it with AbrirCF. Item
 * methods print lines and add each line's rounded amount into per-rate running totals through
 * sumaDeMontos. The partial-close methods use those totals to split a global discount or surcharge
 * by rate group, and a final close sends payments, subtotal and footer text, then calls Cerrar.
 * One printer object, the last-status field retorno and the static digit widths set by
 * cargarConfiguracionImpresora are shared by every method, so the widths must be loaded before any
 * amount is formatted.
 */
using System;
using System.Collections.Generic;
using System.Xml.Linq;
using System.Linq;
using VmaxComVe;
using System.Threading;

namespace Impresora
{
    /// <summary>
    /// Each instance owns its own printer object, and the port is opened when the object is
    /// constructed. Most methods report success only when the status of the last printer call they
    /// made is 0.
    /// </summary>
    public class EleposImpreV2_2204 : Impresora
    {
        #region Atributos

            private bool resp;
            /// <summary>
            /// Status code of the most recent printer call. Methods overwrite it on every call, so
            /// earlier failures inside one method are lost unless they are collected elsewhere, as
            /// the payment loops do.
            /// </summary>
            private uint retorno;
            private string puertoImpresora;
            /// <summary>
            /// The integer and decimal digit counts used for each formatted amount are static, so
            /// they are shared by all instances. They stay 0 until cargarConfiguracionImpresora
            /// assigns them.
            /// </summary>
            public static int pEnteraPrecio;
            public static int pDecimalPrecio;
            public static int pEnteraCantidad;
            public static int pDecimalCantidad;
            public static int pEnteraPrecioDescuento;
            public static int pDecimalPrecioDescuento;
            public static int pEnteraCantidadDescuento;
            public static int pDecimalCantidadDescuento;
            public static int pEnteraDescRecGlobal;
            public static int pDecimalDescRecGlobal;
            /// <summary>
            /// Running base amounts per rate code: E for "0", G for "1", R for "2", A for "3" and P
            /// for "4". sumaDeMontos fills them while lines are printed, and the partial-close
            /// methods read them to split global discounts and surcharges.
            /// </summary>
            private decimal montoE = 0, montoG = 0, montoR = 0, montoA = 0, montoP = 0;
            /// <summary>
            /// The field initializer runs before either constructor body, so the port is opened on
            /// an already created object.
            /// </summary>
            VmaxComVe.VmaxComClass objElepos = new VmaxComVe.VmaxComClass();

        #endregion

        #region Comportamientos

        public EleposImpreV2_2204()
        {
            // The status of this call is not stored, so retorno keeps its default of 0 after
            // construction.
            objElepos.AbrirPuerto("COM1");

        }

        public EleposImpreV2_2204(string puerto)
        {
            retorno = objElepos.AbrirPuerto(puerto);
        }

        public override string[] MensajeError()
        {
            throw new NotImplementedException();
        }

        public override string Modelo()
        {
            return "Elepos Vmax";
        }

        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit)
        {
            try
            {
                // The check is case-insensitive. When direccion carries a custom XML block, the
                // first linea under custom/I700 replaces cliente and the second replaces rif, and
                // any further lines are ignored. Malformed XML makes XDocument.Parse throw, and
                // that exception is caught below.
                if (direccion.ToLower().Contains("<custom>".ToLower()))
                {
                    XDocument docCustom = XDocument.Parse(direccion);
                    int i = 1;
                    IEnumerable<XElement> linea = docCustom.Element("custom").Descendants("I700").Descendants("linea");
                    foreach (XElement custo in linea)
                    {
                        if (i == 1) cliente = custo.Value;
                        if (i == 2) rif = custo.Value;
                        i++;
                    }
                }
                // The header zeroes these four group totals so that lines left over from a
                // previous document are not counted in this one's global discount or surcharge.
                montoE = 0;
                montoG = 0;
                montoR = 0;
                montoA = 0;
                string caracterRenglon = "1";
                string comando = string.Empty;

                // The "1" in the third argument marks a sale, where the return header passes "2".
                // The four empty strings go in the slots that the return header fills with the
                // original invoice number, serial, date and time.
                retorno = objElepos.AbrirCF(cliente, rif, caracterRenglon, comando, comando, comando, comando, 40);
                return retorno == 0;
            }
            catch (Exception ex)
            {
                // The caller receives a plain Exception that carries only the message, without the
                // original exception type or stack trace.
                throw new Exception(ex.Message);
            }
        }

        /// <summary>
        /// This overload prints nothing and always reports success.
        /// </summary>
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string tipo, string ncf, string exonerado)
        {
            return true;
        }

        public override bool RenglonesFactura(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, decimal montoDescuento,Dictionary<string, string> ComandoAux)
        {
            string pCantidad = DecimalToStringPrint(cantidad, pEnteraCantidad,pDecimalCantidad);
            string pPrecio = DecimalToStringPrint(precio, pEnteraPrecio, pDecimalPrecio);
            string pDesc = DecimalToStringPrint(descuento, pEnteraCantidadDescuento, pDecimalCantidadDescuento);
            string pMontoDesc = DecimalToStringPrint(montoDescuento, pEnteraPrecioDescuento, pDecimalPrecioDescuento);
            
            string caracterRenglon = "1";
            string tasaVenta = string.Empty;

            //Tasas especiales para manejar items exentos y no gravados vendidos  
            if (ComandoAux.Count>0)
            { 
                // When ComandoAux has entries it must contain the key "TASA", or the indexer
                // throws KeyNotFoundException. The marker "!" maps to rate code "1", a double
                // quote to "2", "#" to "3", and any other value to "0".
                if (ComandoAux["TASA"].ToString() == "!")
                    tasaVenta = "1";
                else if (ComandoAux["TASA"].ToString() == "\"")
                    tasaVenta = "2";
                else if (ComandoAux["TASA"].ToString() == "#")
                    tasaVenta = "3";
                else
                    tasaVenta = "0";
            }

            // The printed rate comes from the marker when one is given. The group totals below
            // follow the same printed rate.
            string tasa1 = ComandoAux.Count>0 ? tasaVenta : devolverTasa(tasa);

            // A description of 20 or more characters is cut to its first 19, so a 25-character
            // text prints 19 characters, while a 19-character text is printed unchanged.
            retorno = objElepos.Item(descripcion.Length >= 20 ? descripcion.Substring(0, 19) : descripcion, pCantidad, pPrecio, tasa1, caracterRenglon, 40);
            // The line amount is rounded away from zero before it is added to a group. For
            // example, 3 × 1.335 = 4.005 becomes 4.01, which goes to montoG when tasa1 is "1".
            sumaDeMontos(System.Math.Round(((cantidad * precio)), 2, MidpointRounding.AwayFromZero), tasa1, "F");

            // The percentage only appears in the printed text, while the amount sent to the
            // printer and subtracted from the group is the caller's montoDescuento. The discount
            // uses the same rate code as the item it follows.
            if (descuento > 0)
            {
                string msgDesc = "Descuento " + descuento + "%";
                string signo = "1000";
                string tipoDesc = "0";
                retorno = objElepos.ItemDesc(msgDesc, signo, pMontoDesc, tasa1, tipoDesc, 40);
                sumaDeMontos(System.Math.Round((montoDescuento), 2, MidpointRounding.AwayFromZero), tasa1, "D");
            }
            // Only the status of the last call counts, which is ItemDesc when a discount was
            // printed and Item otherwise.
            return retorno == 0;
        }

        /// <summary>
        /// Unlike RenglonesFactura, descuento arrives here as a percentage and is turned into an
        /// amount on this line. For example, precio 10, cantidad 2 and descuento 15 give 20 × 0.15
        /// = 3.00. tx_descuento keeps the original percentage for the printed text.
        /// </summary>
        public override bool RenglonesDevolucion(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, Dictionary<string, string> ComandoAux)
        {
            string pCantidad = DecimalToStringPrint(cantidad, pEnteraCantidad, pDecimalCantidad);
            string pPrecio = DecimalToStringPrint(precio, pEnteraPrecio, pDecimalPrecio);
            string tx_descuento = Convert.ToString(descuento);
            descuento = decimal.Round((precio * cantidad) * (descuento / 100), 2, MidpointRounding.AwayFromZero);
            string pMontoDesc = DecimalToStringPrint(descuento, pEnteraPrecioDescuento, pDecimalPrecioDescuento);
            string caracterRenglon = "1";
            string tasaVenta = string.Empty;

            //Tasas especiales para manejar items exentos y no gravados vendidos  
            if (ComandoAux.Count > 0)
            { 
                // Return lines use the markers "d1", "d2" and "d3" for codes "1" to "3", and any
                // other value maps to "0". As with sales, the key "TASA" must be present whenever
                // ComandoAux is not empty.
                if (ComandoAux["TASA"].ToString() == "d1")
                    tasaVenta = "1";
                else if (ComandoAux["TASA"].ToString() == "d2")
                    tasaVenta = "2";
                else if (ComandoAux["TASA"].ToString() == "d3")
                    tasaVenta = "3";
                else
                    tasaVenta = "0";
            }

            string tasa1 = ComandoAux.Count>0 ? tasaVenta : devolverTasa(tasa);

            //Tasas especiales para manejar items exentos y no gravados vendidos  
            if (ComandoAux.Count > 0)
            {
                if (ComandoAux["TASA"].ToString() == "d1")
                    tasaVenta = "1";
                else if (ComandoAux["TASA"].ToString() == "d2")
                    tasaVenta = "2";
                else if (ComandoAux["TASA"].ToString() == "d3")
                    tasaVenta = "3";
                else
                    tasaVenta = "0";
            }
            tasa1 = ComandoAux.Count > 0 ? tasaVenta : devolverTasa(tasa);


            // The same 19-character cut as for sales applies, but the line is sent with ItemDev.
            retorno = objElepos.ItemDev(descripcion.Length >= 20 ? descripcion.Substring(0, 19) : descripcion, pCantidad, pPrecio, tasa1, caracterRenglon, 40);
            // Return lines are added with "F", like sale lines, so CierreDevolucionParcial splits
            // its global amounts over the returned bases.
            sumaDeMontos(System.Math.Round((cantidad * precio), 2, MidpointRounding.AwayFromZero), tasa1, "F");

            if (descuento > 0)
            {
                string msgDesc = "Descuento " + tx_descuento + "%";
                string signo = "1000"; //Los descuentos/recargos se restan inmediatamente al monto del item inmediatamente superior
                caracterRenglon = "0";
                retorno = objElepos.ItemDesc(msgDesc, signo, pMontoDesc, tasa1, caracterRenglon, 40);
                sumaDeMontos(System.Math.Round((descuento), 2, MidpointRounding.AwayFromZero), tasa1, "D");
            }
            
            return retorno == 0;
        }

        /// <summary>
        /// Both public partial closes share one body and pass an empty footer text.
        /// </summary>
        public override bool CierreFacturaParcial3085(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            return CierreFacturaParcialInterno(descuento, recargo,montoDdescuento,montoRecargo,string.Empty);
        }

        public override bool CierreFacturaParcial(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
        }

        /// <summary>
        /// Each group total is multiplied by the percentage and rounded to 2 places, and the five
        /// shares are sent in one call. For example, with montoG 100.00, montoE 50.00 and descuento
        /// 10, the call sends 10.00 for G, 5.00 for E and 0 for the others. A discount and a
        /// surcharge can both be applied in one call. If neither percentage is above 0, no call is
        /// made and the result reflects whatever status retorno already held.
        /// </summary>
        public override bool CierreFacturaParcialInterno(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo, string MensajeFooter)
        {
            if (descuento > 0)
            {
                string msgDesc = "Descuento Global";
                decimal descE = System.Math.Round(montoE * descuento / 100, 2, MidpointRounding.AwayFromZero);
                decimal descG = System.Math.Round(montoG * descuento / 100, 2, MidpointRounding.AwayFromZero);
                decimal descR = System.Math.Round(montoR * descuento / 100, 2, MidpointRounding.AwayFromZero);
                decimal descA = System.Math.Round(montoA * descuento / 100, 2, MidpointRounding.AwayFromZero);
                decimal descP = System.Math.Round(montoP * descuento / 100, 2, MidpointRounding.AwayFromZero);
                string tmonto = DecimalToStringPrint(descE, pEnteraDescRecGlobal, pDecimalDescRecGlobal);
                string gmonto = DecimalToStringPrint(descG, pEnteraDescRecGlobal, pDecimalDescRecGlobal);
                string rmonto = DecimalToStringPrint(descR, pEnteraDescRecGlobal, pDecimalDescRecGlobal);
                string amonto = DecimalToStringPrint(descA, pEnteraDescRecGlobal, pDecimalDescRecGlobal);
                string pmonto = DecimalToStringPrint(descP, pEnteraDescRecGlobal, pDecimalDescRecGlobal);
                retorno = objElepos.DescuentoCF(msgDesc, tmonto, gmonto, rmonto, amonto, pmonto);
            }

            if (recargo > 0)
            {
                string msgDesc = "Recargo Global";
                decimal recE = System.Math.Round(montoE * recargo / 100, 2, MidpointRounding.AwayFromZero);
                decimal recG = System.Math.Round(montoG * recargo / 100, 2, MidpointRounding.AwayFromZero);
                decimal recR = System.Math.Round(montoR * recargo / 100, 2, MidpointRounding.AwayFromZero);
                decimal recA = System.Math.Round(montoA * recargo / 100, 2, MidpointRounding.AwayFromZero);
                decimal recP = System.Math.Round(montoP * recargo / 100, 2, MidpointRounding.AwayFromZero);
                string tmonto = DecimalToStringPrint(recE, pEnteraDescRecGlobal, pDecimalDescRecGlobal);
                string gmonto = DecimalToStringPrint(recG, pEnteraDescRecGlobal, pDecimalDescRecGlobal);
                string rmonto = DecimalToStringPrint(recR, pEnteraDescRecGlobal, pDecimalDescRecGlobal);
                string amonto = DecimalToStringPrint(recA, pEnteraDescRecGlobal, pDecimalDescRecGlobal);
                string pmonto = DecimalToStringPrint(recP, pEnteraDescRecGlobal, pDecimalDescRecGlobal);
                retorno = objElepos.RecargoCF(msgDesc, tmonto, gmonto, rmonto, amonto, pmonto);
            }

            return retorno == 0;
        }

        /// <summary>
        /// The default amount, vuelto plus totalPag, is paid with the method stored under key "02"
        /// only when formPago is null. Otherwise each method key of the base class's
        /// dicformasDePago that has a positive amount in formPago is paid in that dictionary's
        /// order. The "02" lookup runs in both cases and throws if that key is missing.
        /// </summary>
        public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<string, decimal> formPago)
        {
            
            short VerifVuelto = 1;
            uint pagos = 0;

            // Convert.ToDecimal still throws when vuelto is non-numeric text. Only null or empty
            // text is replaced by "0".
            if (string.IsNullOrEmpty(vuelto)) vuelto = "0";

            string totalPaga = DecimalToStringPrint(((Convert.ToDecimal(vuelto)) + totalPag), pEnteraPrecio, pDecimalPrecio);

            string formaPago = dicformasDePago["02"];

            decimal montoDivisas = 0;

            if(formPago != null)
            {
                foreach (KeyValuePair<string, string> data in Impresora.dicformasDePago)
                {
                    if (formPago.ContainsKey(data.Key))
                    {
                        if (formPago[data.Key] > 0)
                        {
                            totalPaga = DecimalToStringPrint(formPago[data.Key], pEnteraPrecio, pDecimalPrecio);
                            // Payment statuses are combined with bitwise OR, so any non-zero
                            // status from any payment survives into pagos, even though each later
                            // call would otherwise replace it.
                            pagos |= objElepos.PagoCF(totalPaga, data.Value, VerifVuelto);
                            //Referido al IGTF por pago en moneda extranjera
                            if(data.Key.Equals("20") || data.Key.Equals("21") || data.Key.Equals("22") || data.Key.Equals("23") || data.Key.Equals("24"))
                                montoDivisas += formPago[data.Key];
                        }
                    }
                }
            }
            else
                pagos |= objElepos.PagoCF(totalPaga, formaPago, VerifVuelto);
            
            // Amounts paid with the method keys "20" to "24" are summed and sent as the subtotal
            // base with 12 integer and 2 decimal digits. The subtotal is sent after the payments.
            // Its status is overwritten by the text lines and then by Cerrar.
            retorno = objElepos.SubtotalT(DecimalToStringPrint(montoDivisas, 12, 2));


            // The invoice number and the address are printed as free text before the document is
            // closed.
            retorno = objElepos.TextoNoFiscal(num_fac);
            retorno = objElepos.TextoNoFiscal(direc);

            retorno = objElepos.Cerrar(); ;

            // The result is 1 only when the printer took every payment and the close, else 0.
            return (pagos | retorno) == 0 ? 1 : 0;
        }

        /// <summary>
        /// This IGTF overload takes the foreign-currency base from the caller and sends SubtotalT
        /// before any payment, instead of summing the "20" to "24" payments. It also prints that
        /// base on its own line after the payments.
        /// </summary>
        public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<string, decimal> formPago, decimal pBaseIGTF)
        {
            short VerifVuelto = 1;
            uint pagos = 0;

            if (string.IsNullOrEmpty(vuelto)) vuelto = "0";
            
            // As in the other overload, this default amount is used only when formPago is null.
            string totalPaga = DecimalToStringPrint(((Convert.ToDecimal(vuelto)) + totalPag), pEnteraPrecio, pDecimalPrecio);

            string formaPago = dicformasDePago["02"];

            retorno = objElepos.SubtotalT(DecimalToStringPrint(pBaseIGTF, 12, 2));

            if (formPago != null)
            {
                foreach (KeyValuePair<string, string> data in Impresora.dicformasDePago)
                {
                    if (formPago.ContainsKey(data.Key))
                    {
                        if (formPago[data.Key] > 0)
                        {
                            totalPaga = DecimalToStringPrint(formPago[data.Key], pEnteraPrecio, pDecimalPrecio);
                            pagos |= objElepos.PagoCF(totalPaga, data.Value, VerifVuelto);
                        }
                    }
                }
            }
            else
                pagos |= objElepos.PagoCF(totalPaga, formaPago, VerifVuelto);

            if (pBaseIGTF > 0)
            {
                string baseIGTF = FormatDecimalToCultureInfo(pBaseIGTF);
                int blancos = baseIGTF.Length;
                // The label is padded so that label and amount fill exactly 40 characters. For
                // example, an 8-character amount pads "Divisas" to 32. An amount longer than 40
                // characters makes the width negative, and PadRight then throws.
                retorno = objElepos.TextoNoFiscal("Divisas".PadRight(40 - blancos, ' ') + baseIGTF);
            }

            retorno = objElepos.TextoNoFiscal(num_fac);
            retorno = objElepos.TextoNoFiscal(direc);

            retorno = objElepos.Cerrar(); ;

            // The result is 1 only when every payment and the close returned status 0.
            return (pagos | retorno) == 0 ? 1 : 0;
        }

        /// <summary>
        /// fechafact must have at least 16 characters. The first 10 are taken as the date and the 5
        /// starting at index 11 as the time, so index 10 is skipped as a separator. Shorter text
        /// makes Substring throw ArgumentOutOfRangeException.
        /// </summary>
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol)
        {
            if (direccion.ToLower().Contains("<custom>".ToLower()))
            {
                XDocument docCustom = XDocument.Parse(direccion);
                int i = 1;
                IEnumerable<XElement> linea = docCustom.Element("custom").Descendants("I700").Descendants("linea");
                foreach (XElement custo in linea)
                {
                    if (i == 1) cliente = custo.Value;
                    if (i == 2) rif = custo.Value;
                    i++;
                }
            }
            montoE = 0;
            montoG = 0;
            montoR = 0;
            montoA = 0;
            // "2" marks a return, and this call also passes the original invoice number, the
            // serial, the date and the time.
            string caracterRenglon = "2";
            string comando = string.Empty;
            string fecha = fechafact.Substring(0, 10);
            string hora = fechafact.Substring(11, 5);

            retorno = objElepos.AbrirCF(cliente, rif, caracterRenglon, Nfact_profit, serial, fecha, hora, 40);
            // The original invoice reference is printed, followed by a 40-dash rule. Only the
            // status of the rule line decides the result.
            string devolucion = "Fact. Orig: " + Nfact_profit;
            retorno = objElepos.TextoNoFiscal(devolucion);
            devolucion = "----------------------------------------";
            retorno = objElepos.TextoNoFiscal(devolucion);
            return retorno == 0;
        }

        /// <summary>
        /// This overload prints nothing and always reports success.
        /// </summary>
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol, string tipo, string ncf, string ncf_afec, string exonerado, string Nfac_afec)
        {
            return true;
        }

        public override bool DevuelveRenglon(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento)
        {

            string pCantidad = DecimalToStringPrint(cantidad, pEnteraCantidad, pDecimalCantidad);
            string pPrecio = DecimalToStringPrint(precio, pEnteraPrecio, pDecimalPrecio);
            // "0" goes in the argument position that RenglonesFactura fills with "1".
            string signo = "0";

            // This uses Item, not ItemDev. It cuts to 20 characters and does not update the group
            // totals.
            retorno = objElepos.Item(descripcion.Length > 20 ? descripcion.Substring(0, 20) : descripcion, pCantidad, pPrecio, devolverTasa(tasa), signo, 40);

            return retorno == 0;
        }

        /// <summary>
        /// This uses the same per-group split as CierreFacturaParcialInterno, applied to the totals
        /// built by RenglonesDevolucion. For example, montoR 40.00 with a 5% surcharge sends 2.00
        /// for R.
        /// </summary>
        public override bool CierreDevolucionParcial(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo)
        {
  
            if (descuento > 0)
            {
                string msgDesc = "Descuento Global";
                decimal descE = System.Math.Round(montoE * descuento / 100, 2, MidpointRounding.AwayFromZero);
                decimal descG = System.Math.Round(montoG * descuento / 100, 2, MidpointRounding.AwayFromZero);
                decimal descR = System.Math.Round(montoR * descuento / 100, 2, MidpointRounding.AwayFromZero);
                decimal descA = System.Math.Round(montoA * descuento / 100, 2, MidpointRounding.AwayFromZero);
                decimal descP = System.Math.Round(montoP * descuento / 100, 2, MidpointRounding.AwayFromZero);
                string tmonto =  DecimalToStringPrint(descE, pEnteraDescRecGlobal, pDecimalDescRecGlobal);
                string gmonto = DecimalToStringPrint(descG, pEnteraDescRecGlobal, pDecimalDescRecGlobal);
                string rmonto = DecimalToStringPrint(descR, pEnteraDescRecGlobal, pDecimalDescRecGlobal);
                string amonto = DecimalToStringPrint(descA, pEnteraDescRecGlobal, pDecimalDescRecGlobal);
                string pmonto = DecimalToStringPrint(descP, pEnteraDescRecGlobal, pDecimalDescRecGlobal);
                retorno = objElepos.DescuentoCF(msgDesc, tmonto, gmonto, rmonto, amonto, pmonto);
            }

            if (recargo > 0)
            {
                string msgDesc = "Recargo Global";
                decimal recE = System.Math.Round(montoE * recargo / 100, 2, MidpointRounding.AwayFromZero);
                decimal recG = System.Math.Round(montoG * recargo / 100, 2, MidpointRounding.AwayFromZero);
                decimal recR = System.Math.Round(montoR * recargo / 100, 2, MidpointRounding.AwayFromZero);
                decimal recA = System.Math.Round(montoA * recargo / 100, 2, MidpointRounding.AwayFromZero);
                decimal recP = System.Math.Round(montoP * recargo / 100, 2, MidpointRounding.AwayFromZero);
                string tmonto = DecimalToStringPrint(recE, pEnteraDescRecGlobal, pDecimalDescRecGlobal);
                string gmonto = DecimalToStringPrint(recG, pEnteraDescRecGlobal, pDecimalDescRecGlobal);
                string rmonto = DecimalToStringPrint(recR, pEnteraDescRecGlobal, pDecimalDescRecGlobal);
                string amonto = DecimalToStringPrint(recA, pEnteraDescRecGlobal, pDecimalDescRecGlobal);
                string pmonto = DecimalToStringPrint(recP, pEnteraDescRecGlobal, pDecimalDescRecGlobal);
                retorno = objElepos.RecargoCF(msgDesc, tmonto, gmonto, rmonto, amonto, pmonto);

            }

            return retorno == 0;

        }

        /// <summary>
        /// Labels are added only to non-empty values, but empty values are still sent as empty text
        /// lines. The result reflects only the Cerrar status.
        /// </summary>
        public override bool CierreDevolucion(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto)
        {
               
            retorno = objElepos.Subtotal();
            direc = string.IsNullOrEmpty(direc) ? string.Empty : "Direcci¢n : " + direc;
            telef = string.IsNullOrEmpty(telef) ? string.Empty : "Telefono: " + telef;

            retorno = objElepos.TextoNoFiscal(direc);
            retorno = objElepos.TextoNoFiscal(telef);
            retorno = objElepos.TextoNoFiscal(num_fac);

            retorno = objElepos.Cerrar(); ;
            return retorno == 0;

        }

        public override bool CierreDevolucion(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal biIGTF)
        {
            // The IGTF base is sent with 12 integer and 2 decimal digits. The "Divisas" line is
            // added only when the base is positive, and it uses the same 40-character layout as
            // the invoice close.
            string pBaseIGTF = DecimalToStringPrint(biIGTF, 12, 2);

            retorno = objElepos.SubtotalT(pBaseIGTF);

            if (biIGTF > 0)
            {
                string baseIGTF = FormatDecimalToCultureInfo(biIGTF);
                int blancos = baseIGTF.Length;
                retorno = objElepos.TextoNoFiscal("Divisas".PadRight(40 - blancos, ' ') + baseIGTF);
            }

            direc = string.IsNullOrEmpty(direc) ? string.Empty : "Direcci¢n : " + direc;
            telef = string.IsNullOrEmpty(telef) ? string.Empty : "Telefono: " + telef;

            retorno = objElepos.TextoNoFiscal(direc);
            retorno = objElepos.TextoNoFiscal(telef);
            retorno = objElepos.TextoNoFiscal(num_fac);

            retorno = objElepos.Cerrar(); ;

            return retorno == 0;
        }

        /// <summary>
        /// Maps a rate percentage to a printer rate code: 12 or 16 gives "1", 8 gives "2", 10, 22
        /// or 31 gives "3", and any other number gives "0". Decimal equality compares values, so
        /// "16.00" also gives "1". Text that does not parse under the current culture gives an
        /// empty string, which sumaDeMontos then ignores, so that line is not counted in any group.
        /// </summary>
        private string devolverTasa(string tasa)
        {
            decimal resultado;
            string tasaa = string.Empty;

            if (decimal.TryParse(tasa, out resultado)) //Si se puede convertir
                if (resultado == 12.0M || resultado == 16.0M)  //Tasa general
                    tasaa = "1";
                else
                    if (resultado == 8.0M)  // Tasa reducida
                    tasaa = "2";
                else
                        if (resultado == 10.0M || resultado == 22.0M || resultado == 31.0M)  // Tasa adicional 
                    tasaa = "3";
                else
                    tasaa = "0";
            return tasaa;
        }

        /// <summary>
        /// tipo "F" adds the amount and any other tipo subtracts it. A rate code other than "0" to
        /// "4" leaves every total unchanged.
        /// </summary>
        private void sumaDeMontos(decimal monto, string tasa, string tipo)
        {
            string tasaa = tasa;
            
            switch (tasaa)  //Calcular el total de bases imponibles 
            {
                case "0":
                    if (tipo == "F")
                        montoE += monto;
                    else
                        montoE -= monto;
                    break;
                case "1":
                     if (tipo == "F")
                        montoG += monto;
                    else
                        montoG -= monto;               
                    break;
                case "2":
                    if (tipo == "F")
                        montoR += monto;
                    else
                        montoR -= monto;
                    break;
                case "3":
                    if(tipo == "F")
                        montoA += monto;
                    else
                         montoA -= monto;
                    break;
                case "4":
                    if (tipo == "F")
                        montoP += monto;
                    else
                        montoP -= monto;
                    break;
            }
        }

        public override bool ReporteX()
        {
            return objElepos.ReporteX() == 0;
        }

        /// <summary>
        /// Blocks the calling thread for 15 seconds after the Z report, whatever status it
        /// returned.
        /// </summary>
        public override bool ReporteZ()
        {
            retorno = objElepos.ReporteZ();
            Thread.Sleep(15000);
            return retorno == 0;
        }

        public override bool ManejaComentarioFinal()
        {
            return true;
        }

        public override short TipoComentarioRenglon()
        {
            return 1;
        }

        public override bool ErrorEstatus()
        {
            throw new NotImplementedException();
        }

        public override bool AbreDocumentoNOFiscal()
        {
            retorno = objElepos.AbrirDNF();
            return retorno == 0;
        }

        public override bool LimpiaBuffer()
        {
            return true;
        }

        public override bool AnularFactura()
        {
            retorno = objElepos.Cancelar(); ;
            return retorno == 0;
        }

        public override string Modelo2()
        {
            return string.Empty;
        }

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
            return true;
        }

        public override bool RenglonDocumentoNOFiscal(string linea)
        {
            retorno = objElepos.TextoNoFiscal(linea);
            return retorno == 0;
        }

        public override bool CierreDocumentoNOFiscal(string linea)
        {
            // Only CerrarDNF is called. The linea argument is not printed.
            retorno = objElepos.CerrarDNF();
            return retorno == 0;
        }

        /// <summary>
        /// ObtenerReporteMf fills RetornoMF, and the last Z number is padded to 8 digits, for
        /// example 42 becomes "00000042". Any exception makes the method return null.
        /// </summary>
        public override string UltimoZ()
        {
            try
            {
                string resultados = String.Empty;
                retorno = objElepos.ObtenerReporteMf(resultados);
                return Convert.ToString(objElepos.RetornoMF.uiUltNumZ).Trim().PadLeft(8, '0');
            }
            catch (Exception) {
                return null;
            }
        }

        /// <summary>
        /// Reads the counters and pads the last invoice number to 9 digits, for example 1234
        /// becomes "000001234". Any exception makes the method return null.
        /// </summary>
        public override string UltimaFactura()
        {
            try
            {
                retorno = objElepos.ObtenerContadores();
                uint ultimafactura = objElepos.RetornoContadores.uiUltFacturaAbierta;
                return ultimafactura.ToString().Trim().PadLeft(9, '0');
            }
            catch (Exception) {
                return null;
            }

        }

        /// <summary>
        /// Uses the same counter read as UltimaFactura, but returns the last credit-note number.
        /// </summary>
        public override string UltimaNC()
        {
            try
            {
                retorno = objElepos.ObtenerContadores();
                uint ultimaNC = objElepos.RetornoContadores.uiUltNCAbierta;
                return ultimaNC.ToString().Trim().PadLeft(9, '0');
            }
            catch (Exception) {
                return null;
            }
        }

        /// <summary>
        /// A null serial returns ten question marks, while an exception returns null, so callers
        /// can tell the two cases apart.
        /// </summary>
        public override string SerialImpre()
        {
            try
            {
                retorno = objElepos.ObtenerReporteInformativo();
                return objElepos.RetornoMI.sSerial == null ? "??????????" : objElepos.RetornoMI.sSerial;
            }
            catch (Exception) {
                return null;
            }
        }

        /// <summary>
        /// Returns false when the printer answers with an empty serial. Any exception is replaced
        /// by a new exception with a fixed connection message.
        /// </summary>
        public override bool ProbarConexion()
        {
            try
            {
                retorno = objElepos.ObtenerReporteInformativo();
                return !string.IsNullOrEmpty(objElepos.RetornoMI.sSerial);
            }
            catch (Exception )
            {
                throw new Exception("No se pudo establecer conexión con la Impresora Fiscal");
            }
        }

        public override bool PermiteRecargoGlobal()
        {
            return true;
        }

        public override bool AbrirGaveta()
        {
            return true;
        }

        public override bool RenglonesComentario(string linea)
        {
            return true;
        }
        
        public override bool ManejaComentario()
        {
            return false;
        }

        /// <summary>
        /// Custom XML in comentario prints each linea under custom/P700. Otherwise each non-empty
        /// argument is printed on its own line in the order comentario, vendedor, turno, caja,
        /// sucursal, supervisor, items, and num_fac is never printed. A null argument is not equal
        /// to string.Empty, so it is sent to TextoNoFiscal, and a null comentario throws at
        /// ToLower.
        /// </summary>
        public override void imprimeComentarioFinal(string comentario, string vendedor, string turno, string num_fac, string caja, string sucursal, string supervisor, string items)
        {
            if (comentario.ToLower().Contains("<custom>"))
            {
                XDocument docCustom = XDocument.Parse(comentario);
                IEnumerable<XElement> linea = docCustom.Element("custom").Descendants("P700").Descendants("linea");
                foreach (XElement custo in linea)
                {
                    string lineaCo = custo.Value;
                    retorno = objElepos.TextoNoFiscal(lineaCo);
                }
            }
            else
            {
                string line = string.Empty;
                if (comentario != string.Empty)
                {
                    line = comentario;
                    retorno = objElepos.TextoNoFiscal(line);
                }
                if (vendedor != string.Empty)
                {
                    line = vendedor;
                    retorno = objElepos.TextoNoFiscal(line);
                }

                if (turno != string.Empty)
                {
                    line = turno;
                    retorno = objElepos.TextoNoFiscal(line);
                }

                if (caja != string.Empty)
                {
                    line = caja;
                    retorno = objElepos.TextoNoFiscal(line);
                }

                if (sucursal != string.Empty)
                {
                    line = sucursal;
                    retorno = objElepos.TextoNoFiscal(line);
                }

                if (supervisor != string.Empty)
                {
                    line = supervisor;
                    retorno = objElepos.TextoNoFiscal(line);
                }

                if (items != string.Empty)
                {
                    line = items;
                    retorno = objElepos.TextoNoFiscal(line);
                }

            }

        }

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

        public override int DecimalesCantidad()
        {
            return 3;
        }

        public override string ModoImpre()
        {
            throw new NotImplementedException();
        }

        public override string TotalFactEnCurso()
        {
            return string.Empty;
        }

        /// <summary>
        /// This local retorno hides the field, so reading the rates leaves the class status
        /// unchanged.
        /// </summary>
        public override string validarTasas(Dictionary<string, decimal> pTasasImpuestos)
        {
            string tasaIgtf = string.Empty;
            string tasaIVA = string.Empty;
            string resultado = string.Empty;

            uint retorno = 0;

            //Para obtener la tasa
            retorno = objElepos.ObtenerReporteInformativo();
            // Printer rates whose text is not 4 characters long get one leading "0", so "800"
            // becomes "0800". Only a single zero is ever added.
            string tg = objElepos.RetornoMI.sTasa_1.ToString().Length!=4 ? ("0" + objElepos.RetornoMI.sTasa_1.ToString()) : objElepos.RetornoMI.sTasa_1.ToString();
            string msg = objElepos.RetornoMI.sTasa_2.ToString().Length!=4 ? ("0" + objElepos.RetornoMI.sTasa_2.ToString()) : objElepos.RetornoMI.sTasa_2.ToString();
            string ad = objElepos.RetornoMI.sTasa_3.ToString().Length!=4 ? ("0" + objElepos.RetornoMI.sTasa_3.ToString()) : objElepos.RetornoMI.sTasa_3.ToString();
            tasaIgtf = objElepos.RetornoMI.sTasaIGTF.ToString().Length!=4 ? ("0" + objElepos.RetornoMI.sTasaIGTF.ToString()) : objElepos.RetornoMI.sTasaIGTF.ToString();

            // Each configured rate is formatted with 2 integer and 2 decimal digits and compared
            // as text. The method returns the message for the first mismatch in dictionary order.
            // Keys other than G, R, A and II are skipped, and an empty string means everything
            // matched.
            foreach (KeyValuePair<string, decimal> data in pTasasImpuestos)
            {
                tasaIVA = DecimalToStringPrint(data.Value, 2, 2);
                if (data.Key.Equals("G")) if (!tasaIVA.Equals(tg)) return resultado = "La tasa General de la impresora no coincide con el valor configurado en el sistema.";
                if (data.Key.Equals("R")) if (!tasaIVA.Equals(msg)) return resultado = "La tasa Reducida de la impresora no coincide con el valor configurado en el sistema.";
                if (data.Key.Equals("A")) if (!tasaIVA.Equals(ad)) return resultado = "La tasa Adicional para bienes de consumo de la impresora no coincide con el valor configurado en el sistema.";
                if (data.Key.Equals("II")) if (!tasaIVA.Equals(tasaIgtf)) return resultado = "IGTF para pago en moneda internacional de la impresora no coincide con el valor configurado en el sistema.";
            }

            return resultado;
        }

        /// <summary>
        /// The quantity widths of 5 integer and 3 decimal digits agree with the 3 decimals reported
        /// by DecimalesCantidad. These values must be set before any item or close formats an
        /// amount.
        /// </summary>
        public override void cargarConfiguracionImpresora()
        {
            pEnteraPrecio = 10;
            pDecimalPrecio = 2;
            pEnteraCantidad = 5;
            pDecimalCantidad = 3;
            pEnteraPrecioDescuento = 10;
            pDecimalPrecioDescuento = 2;
            pEnteraCantidadDescuento = 5;
            pDecimalCantidadDescuento = 3;
            pEnteraDescRecGlobal = 10;
            pDecimalDescRecGlobal = 2;
        }

        public override bool manejaIGTF()
        {
            return true;
        }

        #endregion
    }
}
