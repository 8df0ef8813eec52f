/*
 * Drives a fiscal printer through an ActiveX control hosted on a form, implementing the Impresora
 * operations for sales, returns, daily reports and non-fiscal text. The running totals set an
 * order on the calls: a header (EncabezadoFactura or EncabezadoDevolucion) zeroes the four
 * per-letter totals, the line methods add line amounts and subtract line discounts, and the
 * partial closes split a global discount percentage across those totals. Most public methods first
 * check Formaocx.InvokeRequired and, from another thread, re-run themselves on the form's thread
 * and wait for the result through EndInvoke. Amounts reach the control as digit strings with an
 * implied decimal point, built by devolverCatidadEnString.
 */
using System;
using System.Collections.Generic;
using System.Xml.Linq;

namespace Impresora
{
    public class EleposImpre : Impresora
    {
        /// <summary>
        /// Result of the most recent control call; methods that send several commands overwrite it
        /// in turn, so what they return is the last call's result.
        /// </summary>
        private bool resp;
        private string puertoImpresora;
        /// <summary>
        /// The control instance taken from Formaocx; every printer command goes through it.
        /// </summary>
        public AxVMAXOCX.AxVMAX objElepos;
             
        /// <summary>
        /// Running totals per tax letter (E, G, R, A) for the open document: zeroed by the two
        /// header methods, changed through sumaDeMontos, and read by the partial closes to split a
        /// global discount.
        /// </summary>
        private decimal montoE = 0;
        private decimal montoG = 0;
        private decimal montoR = 0;
        private decimal montoA = 0;
        
        /// <summary>
        /// Created with each instance; when InvokeRequired is true, control calls are marshaled to
        /// this form's thread.
        /// </summary>
        public FrmImpresoraOCX Formaocx = new FrmImpresoraOCX();

        /// <summary>
        /// Opens the control on port 1.
        /// </summary>
        public EleposImpre()
        {
            objElepos = Formaocx.axVMAX1;
            objElepos.NPuerto = 1;
            objElepos.AbrirPuerto();
        }

        /// <summary>
        /// Expects a name like "COM3": removing "COM" leaves "3", which becomes port 3. Replace is
        /// case-sensitive, so "com3" stays non-numeric and Convert.ToInt32 throws FormatException.
        /// </summary>
        public EleposImpre(string puerto)
        {
            objElepos = Formaocx.axVMAX1;
            short comnum = (short)Convert.ToInt32(puerto.Replace("COM", ""));
            objElepos.NPuerto = comnum;
            objElepos.AbrirPuerto();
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
                // With a custom block in the address, the first two linea elements under I700
                // replace cliente and rif; further ones are ignored, and with only one, rif keeps
                // its value. Example:
                // <custom><I700><linea>A</linea><linea>B</linea></I700></custom> makes cliente "A"
                // and rif "B". The text test ignores case but the element lookup does not, so the
                // root must be named exactly custom or Element returns null and the call fails.
                if (direccion.ToLower().Contains("<custom>".ToLower()))
                {
                    XDocument xmlDoc = XDocument.Parse(direccion);

                    var queryDireccion = xmlDoc.Element("custom").Descendants("I700").Descendants("linea");

                    int bandera = 1;
                    foreach (XElement element in queryDireccion)
                    {
                        if (bandera == 1)
                            cliente = element.Value;
                        else if (bandera == 2)
                            rif = element.Value;
                        bandera++;
                    }
                }


                // Starts the new document's totals; without this, amounts from the previous
                // document would enter the global discount split.
                montoE = 0;
                montoG = 0;
                montoR = 0;
                montoA = 0;

                string fiscal = "1"; //No Fiscal ="0" ; Fiscal ="1";
                // The same empty string fills all four trailing ref arguments; for a return these
                // carry the original number, serial, date and time.
                string comprobante = string.Empty;
                
                // The re-run on the form's thread happens after the XML was applied, so it
                // receives the replaced cliente and rif; EndInvoke blocks until it returns.
                if (Formaocx.InvokeRequired)
                {
                    return (bool)Formaocx.EndInvoke(Formaocx.BeginInvoke(new Func<bool>(() => this.EncabezadoFactura(cliente, rif, direccion, telefono, Nfact_profit))));
                }

                return objElepos.AbrirCF(ref cliente, ref rif, ref fiscal, ref comprobante, ref comprobante, ref comprobante, ref comprobante); //Este  metodo permite abrir la cabecera de una factura fiscal.
               
            }
            catch (Exception ex)
            {
                // Any failure, including malformed XML from XDocument.Parse, reaches the caller as
                // a plain Exception carrying only the message.
                throw new Exception(ex.Message);
            }
        }

        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string tipo, string ncf, string exonerado)
        {
            return true;
        }

        /// <summary>
        /// Maps a numeric rate text to a letter: 12 or 16 give G, 8 gives R, 10 or 22 give A, any
        /// other number gives E. Text that doesn't parse yields an empty string, which sumaDeMontos
        /// then ignores. Decimal equality ignores scale, so "16.00" also gives G.
        /// </summary>
        private string devolverTasa(string tasa)
        {
            decimal Tasa;
            string pTasa = string.Empty;

            if (decimal.TryParse(tasa, out Tasa))
            {
                if (Tasa == 12 || Tasa == 16)
                    pTasa = "G";
                else if (Tasa == 8)
                    pTasa = "R";
                else if (Tasa == 10 || Tasa == 22)
                    pTasa = "A";
                else 
                    pTasa = "E";
            }
            return pTasa;
        }

        /// <summary>
        /// Adds monto to the letter's total when tipo is "F" and subtracts it for any other tipo
        /// (callers pass "D" for discounts). An unknown or empty letter changes nothing.
        /// </summary>
        private void sumaDeMontos(decimal monto, string tasa, string tipo)
        {
            string pTasa = tasa;

            switch (pTasa)
            {
                case "E":
                    montoE = (tipo == "F") ? montoE + monto :  montoE -  monto;
                    break;
                case "G":
                    montoG = (tipo == "F") ? montoG + monto :   montoG - monto ;
                    break;
                case "R":
                    montoR = (tipo ==  "F") ? montoR + monto :   montoR - monto;
                    break;
                case "A":
                    montoA = (tipo == "F") ? montoA + monto :   montoA - monto ;
                    break;
                default:
                    break;

            }
        }

        /// <summary>
        /// Turns an amount into digits with an implied decimal point: 15.5 with two decimals is
        /// "1550", and zero is "000". Values of decimales other than 2 or 3 round to two places but
        /// append no fraction, so 5.67 with 0 gives "5". The integer part must fit an int, or the
        /// cast throws OverflowException.
        /// </summary>
        private string devolverCatidadEnString(decimal valor, int decimales)
        {
            int ValorEntero = 0;
            int ValorDecimal = 0;

            valor = Math.Round(valor, decimales == 3 ? 3 : 2);

            ValorEntero = (int)decimal.Truncate(valor);
            // The fraction is cut, not rounded, after the round above to two decimals (three when
            // decimales is 3). Example: 12.345 rounds to 12.34 (banker's rounding), giving "1234"
            // for two decimals, and stays 12.345, giving "12345", for three.
            ValorDecimal = (int)(decimal.Truncate((valor - ValorEntero) *(decimales == 3 ? 1000 : 100)));

            string fValorStr = ValorEntero.ToString();

            if (decimales == 2)
                fValorStr += string.Format("{0:00}", ValorDecimal);
            // Three decimals keep the third digit, so 1.5 becomes "1500" and a quantity of 1.234
            // is sent as "1234".
            if (decimales == 3)
                fValorStr += string.Format("{0:000}", ValorDecimal);
            return fValorStr;
        }

        public override bool RenglonesFactura(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, decimal montoDescuento, Dictionary<string, string> ComandoAux)
        {

            if (Formaocx.InvokeRequired)
            {
                return (bool)Formaocx.EndInvoke(Formaocx.BeginInvoke(new Func<bool>(() => this.RenglonesFactura(tasa, cantidad, precio, descripcion, codigo, descuento, montoDescuento, ComandoAux))));
            }

            // Quantity keeps three decimals, matching DecimalesCantidad, and price two: 1.5 units
            // at 2.35 are sent as "1500" and "235".
            string fCantidad = devolverCatidadEnString(cantidad, 3);
            string fPrecio = devolverCatidadEnString(precio, 2);
            short fImprime = 1; // si imprime=1, No imprime=0.
            string fTasa = string.Empty;

            // Custom codes take precedence over the numeric rate for the printer letter, and the
            // running totals below use the same letter, so the global discount is split as printed.
            if (ComandoAux.Count > 0)
            {   //Si tasa viene con parametros personalizados se toma la tasa corrcta
                if (ComandoAux["TASA"].ToString() == "!")
                    fTasa = "G";
                else if (ComandoAux["TASA"].ToString() == "\"")
                    fTasa = "R";
                else if (ComandoAux["TASA"].ToString() == "#")
                    fTasa = "A";
                else
                    fTasa = "E";
            }
            // Without custom codes the letter comes from the numeric rate. When ComandoAux has any
            // entry it must contain TASA, or the indexer throws KeyNotFoundException.
            string ftasa = ComandoAux.Count > 0 ? fTasa  : devolverTasa(tasa);

            if (Formaocx.InvokeRequired)
            {
                return (bool)Formaocx.EndInvoke(Formaocx.BeginInvoke(new Func<bool>(() => this.RenglonesFactura(tasa, cantidad, precio, descripcion, codigo, descuento, montoDescuento, ComandoAux))));
            }


            // The letter sent with the line is the one its amount is tallied under. Example: 1.5 ×
            // 2.35 = 3.525, rounded away from zero to 3.53 and added to that letter's total.
            resp = objElepos.Item(ref descripcion, ref fCantidad, ref fPrecio, ref ftasa, ref fImprime);
            sumaDeMontos(Math.Round((cantidad * precio), 2, MidpointRounding.AwayFromZero), ftasa, "F");

            // When a discount line is sent, the method returns ItemDesc's result, since it
            // overwrites the one from Item.
            if (descuento > 0)
            {
                string desc = "Descuento " + descuento + "%";
                // The discount amount sent is the caller's montoDescuento; the percentage only
                // appears in the description text.
                string mondesc = devolverCatidadEnString(Math.Round(montoDescuento, 2, MidpointRounding.AwayFromZero), 2);
                short anula = 0;
                resp = objElepos.ItemDesc(ref desc, ref mondesc, ref ftasa, ref anula);
                // Subtracting the discount keeps each total equal to the net line amounts, which
                // the global discount is later taken from.
                sumaDeMontos(Math.Round(montoDescuento, 2, MidpointRounding.AwayFromZero), ftasa, "D");
            }


            return resp;



        }

        /// <summary>
        /// Here descuento is a percentage and the amount is derived from it. Returns use their own
        /// custom codes, d1, d2 and d3 for G, R and A, and the line goes out through ItemDev.
        /// </summary>
        public override bool RenglonesDevolucion(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, Dictionary<string, string> ComandoAux)
        {

            string fCantidad = devolverCatidadEnString(cantidad, 3);
            string fPrecio = devolverCatidadEnString(precio, 2);
            string ftasa = string.Empty;
            string fDes = Convert.ToString(descuento); //Se guarda el porcentaje de descuento
            decimal porcentajeDescuento = descuento;

            // Example: 2 × 10.00 at 15% gives 20.00 × 0.15 = 3.00, sent as "300" and subtracted
            // from the letter's total.
            descuento = decimal.Round((precio * cantidad) * (descuento / 100), 2, MidpointRounding.AwayFromZero);

            short fImprime = 1; // si imprime=1, No imprime=0.

            string fTasa = string.Empty;
            if (ComandoAux.Count > 0)
            {   //Si tasa viene con parametros personalizados se toma la tasa corrcta
                if (ComandoAux["TASA"].ToString() == "d1")
                    fTasa = "G";
                else if (ComandoAux["TASA"].ToString() == "d2")
                    fTasa = "R";
                else if (ComandoAux["TASA"].ToString() == "d3")
                    fTasa = "A";
                else
                    fTasa = "E";
            }
            ftasa = ComandoAux.Count > 0 ? fTasa : devolverTasa(tasa);


            if (Formaocx.InvokeRequired)
            {
                // The re-run gets porcentajeDescuento, the original percentage, because descuento
                // already holds the computed amount; passing descuento would apply it as a
                // percentage a second time.
                return (bool)Formaocx.EndInvoke(Formaocx.BeginInvoke(new Func<bool>(() => this.RenglonesDevolucion(tasa, cantidad, precio, descripcion, codigo, porcentajeDescuento, ComandoAux))));
            }


            if (ComandoAux.Count > 0)
            {   //Si tasa viene con parametros personalizados se toma la tasa corrcta
                if (ComandoAux["TASA"].ToString() == "d1")
                    fTasa = "G";
                else if (ComandoAux["TASA"].ToString() == "d2")
                    fTasa = "R";
                else if (ComandoAux["TASA"].ToString() == "d3")
                    fTasa = "A";
                else
                    fTasa = "E";
            }
            ftasa = ComandoAux.Count > 0 ? fTasa : devolverTasa(tasa);

            // Return lines are tallied with "F" and their discounts with "D", the same signs as
            // sale lines, so the totals hold the return's net amounts for its global discount.
            resp = objElepos.ItemDev(ref descripcion, ref fCantidad, ref fPrecio, ref ftasa, ref fImprime);
            sumaDeMontos(Math.Round((cantidad * precio), 2, MidpointRounding.AwayFromZero), ftasa, "F");

            if (descuento > 0)
            {
                string desc = "Descuento " + fDes + "%";
                string mondesc = devolverCatidadEnString(descuento, 2);
                // The discount line's last argument is 0, through the reused fImprime variable, as
                // anula is 0 in RenglonesFactura.
                fImprime = 0;
                resp = objElepos.ItemDesc(ref desc, ref mondesc, ref ftasa, ref fImprime);
                sumaDeMontos(Math.Round(descuento, 2, MidpointRounding.AwayFromZero), ftasa, "D");
            }

            return resp;


        }

        public override bool CierreFacturaParcial3085(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            // Both public partial closes delegate here with an empty footer text.
            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, String.Empty);
        }

        public override bool CierreFacturaParcial(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, String.Empty);
        }

        public override bool CierreFacturaParcialInterno(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo, string MensajeFooter)
        {
            if (Formaocx.InvokeRequired)
            {
                // The re-run on the form's thread goes through CierreFacturaParcial, which comes
                // back to this method with an empty footer.
                return (bool)Formaocx.EndInvoke(Formaocx.BeginInvoke(new Func<bool>(() => this.CierreFacturaParcial(descuento, recargo, montoDdescuento, montoRecargo))));
            }

            // Each letter's share is its running total times the global percentage, rounded away
            // from zero. With montoG 100.00, montoE 20.00 and descuento 10, G gets 10.00 ("1000"),
            // E gets 2.00 ("200"), and letters with zero totals get "000".
            decimal montogE = Math.Round(((montoE * descuento) / 100), 2, MidpointRounding.AwayFromZero);
            decimal montogG = Math.Round(((montoG * descuento) / 100), 2, MidpointRounding.AwayFromZero);
            decimal montogR = Math.Round(((montoR * descuento) / 100), 2, MidpointRounding.AwayFromZero);
            decimal montogA = Math.Round(((montoA * descuento) / 100), 2, MidpointRounding.AwayFromZero);
            bool descuentoCF = true;


            // With no global discount, DescuentoCF isn't sent and descuentoCF stays true, so
            // SubTotal alone decides the result.
            if (descuento > 0)
            {
                string desc = "Descuento Global";
                string mondescE = devolverCatidadEnString(montogE, 2);
                string mondescG = devolverCatidadEnString(montogG, 2);
                string mondescR = devolverCatidadEnString(montogR, 2);
                string mondescA = devolverCatidadEnString(montogA, 2);

                descuentoCF = objElepos.DescuentoCF(ref desc, ref mondescE, ref mondescG, ref mondescR, ref mondescA);
            }
            // SubTotal is sent whether or not a discount was printed; a refused discount fails the
            // close as a refused SubTotal does.
            resp = objElepos.SubTotal() && descuentoCF;

            return resp;
        }

        /// <summary>
        /// Same split and SubTotal as the sale close, without the thread check, so it runs on
        /// whichever thread calls it.
        /// </summary>
        public override bool CierreDevolucionParcial(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo)
        {
            decimal montogE = Math.Round(((montoE * descuento) / 100), 2, MidpointRounding.AwayFromZero);
            decimal montogG = Math.Round(((montoG * descuento) / 100), 2, MidpointRounding.AwayFromZero);
            decimal montogR = Math.Round(((montoR * descuento) / 100), 2, MidpointRounding.AwayFromZero);
            decimal montogA = Math.Round(((montoA * descuento) / 100), 2, MidpointRounding.AwayFromZero);
            bool descuentoCF = true;


            if (descuento > 0)
            {
                string desc = "Descuento Global";
                string mondescE = devolverCatidadEnString(montogE, 2);
                string mondescG = devolverCatidadEnString(montogG, 2);
                string mondescR = devolverCatidadEnString(montogR, 2);
                string mondescA = devolverCatidadEnString(montogA, 2);

                descuentoCF = objElepos.DescuentoCF(ref desc, ref mondescE, ref mondescG, ref mondescR, ref mondescA);
            }
            resp = objElepos.SubTotal() && descuentoCF;
            
            return resp;
        }


        /// <summary>
        /// Sends one cash payment for the whole amount, closes the document, then prints num_fac,
        /// direc and telef as text and closes that text. Returns 0 when that last close succeeds
        /// and 1 otherwise; the earlier calls' results are overwritten and don't affect it.
        /// </summary>
        public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<string, decimal> formPago)
        {

            if (Formaocx.InvokeRequired)
            {
                return (int)Formaocx.EndInvoke(Formaocx.BeginInvoke(new Func<int>(() => this.CierreFacturaFinal(tipo, telef, direc, vendedor, turno, num_fac, caja, sucursal, cajero, totalItems, vuelto, totalPag, formPago))));
            }

            short pagotipo = 1; //No aplica=0,Efectivo=1.
            // Empty or null change counts as zero. Example: totalPag 95.00 and vuelto "5" give
            // 100.00, sent as "10000". Convert.ToDecimal reads vuelto with the current culture and
            // throws FormatException on non-numeric text.
            if (string.IsNullOrEmpty(vuelto))
                vuelto = "0";
            Decimal vtotal = Convert.ToDecimal(vuelto) + totalPag;
            string totalpagar = devolverCatidadEnString(vtotal, 2);
            string pagovD = "Efectivo";




            resp = objElepos.PagoCF(ref pagovD, ref totalpagar, ref pagotipo);


            resp = objElepos.CerrarCF();
            resp = objElepos.TextoDNF(ref num_fac);
            resp = objElepos.TextoDNF(ref direc);
            resp = objElepos.TextoDNF(ref telef);

            resp = objElepos.CerrarDNF();//Este  metodo permite cerrar la impresion de comentarios luego de la factura.
            if (resp)
                return 0;
            else
                return 1;

        }

        /// <summary>
        /// Prints the address, phone and number lines before CerrarCF, with labels added only to
        /// non-empty values; the return value is CerrarCF's result alone.
        /// </summary>
        public override bool CierreDevolucion(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto)
        {
            
            if (Formaocx.InvokeRequired)
            {  
                return (bool)Formaocx.EndInvoke(Formaocx.BeginInvoke(new Func<bool>(() => this.CierreDevolucion(tipo, telef, direc, vendedor, turno, num_fac, caja, sucursal, cajero, totalItems, vuelto))));
            }

            direc = string.IsNullOrEmpty(direc) ? string.Empty : "Direcci\u00A2n : " + direc;
            telef = string.IsNullOrEmpty(telef) ? string.Empty : "Telefono: " + telef;

            objElepos.TextoDNF(ref direc);
            objElepos.TextoDNF(ref telef);
            objElepos.TextoDNF(ref num_fac);
            resp = objElepos.CerrarCF();


            return resp;
        }

        /// <summary>
        /// Neither report marshals to the form's thread; each passes its one-letter type to
        /// CierreDiario.
        /// </summary>
        public override bool ReporteX()
        {

            string ReporteX = "X";
            resp = objElepos.CierreDiario(ref ReporteX);
            return resp;
        }

        public override bool ReporteZ()
        {
            string ReporteZ = "Z";
            resp = objElepos.CierreDiario(ref ReporteZ);
            // Blocks the calling thread for fifteen seconds after the Z command before returning
            // its result.
            System.Threading.Thread.Sleep(15000);
            return resp;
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
             resp = objElepos.AbrirDNF();
            return true;
        }

        /// <summary>
        /// Same custom-XML handling and total reset as EncabezadoFactura but without the try block,
        /// so parse failures surface with their own exception types, and a null direccion throws
        /// NullReferenceException at ToLower.
        /// </summary>
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol)
        {
            if (direccion.ToLower().Contains("<custom>".ToLower()))
            {
                XDocument xmlDoc = XDocument.Parse(direccion);

                var queryDireccion = xmlDoc.Element("custom").Descendants("I700").Descendants("linea");

                int bandera = 1;
                foreach (XElement element in queryDireccion)
                {
                    if (bandera == 1)
                        cliente = element.Value;
                    else if (bandera == 2)
                        rif = element.Value;
                    bandera++;
                }
            }

            montoE = 0;
            montoG= 0;
            montoR = 0;
            montoA = 0;

            String fiscal = "D"; //No Fiscal ="0" ; Por Cortesia="C"; Devolucion="D"; Documento anulado="K";
            string comprobante = string.Empty;
            
            // fechafact must have at least 16 characters: the first ten go out as the date and the
            // five starting at index 11 as the time, fitting a date, one separator and hh:mm. A
            // shorter string throws ArgumentOutOfRangeException.
            string fecha = fechafact.Substring(0,10);
            string hora = fechafact.Substring(11, 5);

            if (Formaocx.InvokeRequired)
            {
                // The re-run gets the original fechafact and recomputes fecha and hora on the
                // form's thread.
                return (bool)Formaocx.EndInvoke(Formaocx.BeginInvoke(new Func<bool>(() => this.EncabezadoDevolucion(cliente, rif, direccion, telefono, Nfact_profit, fechafact, serial, Ndevol))));
            }

            //                                           cliente,   rif,      fiscal,    nfiscal,   serial,    fecha ,   hora
            resp = objElepos.AbrirCF(ref cliente, ref rif, ref fiscal, ref Nfact_profit, ref serial, ref fecha, ref  hora); //Este  metodo permite abrir la cabecera de una Nota de Devolución Fiscal.
           
            // After the header, two text lines follow, the original invoice number and a
            // separator; the method returns the result of the last one.
            string cad = "Fact. Orig: " + Nfact_profit;
            resp = objElepos.TextoDNF(ref cad);//Permite Imprimir comentario
            cad = "----------------------------------------";
            resp = objElepos.TextoDNF(ref cad);//Permite Imprimir comentario

            return resp;
        }

        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol, string tipo, string ncf, string ncf_afec, string exonerado, string Nfac_afec)
        {
            return true;
        }

        /// <summary>
        /// Sends the line with printing off (Imprime = 0) and takes the letter only from the
        /// numeric rate, with no custom codes and no discount line.
        /// </summary>
        public override bool DevuelveRenglon(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento)
        {
            string Cantidad = devolverCatidadEnString(cantidad, 3);
            string Precio = devolverCatidadEnString(precio, 2);
            short Imprime = 0; // si imprime=1, No imprime=0.

            if (Formaocx.InvokeRequired)
            {
                return (bool)Formaocx.EndInvoke(Formaocx.BeginInvoke(new Func<bool>(() => this.DevuelveRenglon(tasa, cantidad, precio, descripcion, codigo, descuento))));
            }

            tasa = devolverTasa(tasa);
            // Does not update the running totals.
            resp = objElepos.Item(ref descripcion, ref Cantidad, ref Precio, ref tasa, ref Imprime);
            return resp;
        }

        public override bool LimpiaBuffer()
        {
            return true;
        }

        public override bool AnularFactura()
        {

            if (Formaocx.InvokeRequired)
            {
                return (bool)Formaocx.EndInvoke(Formaocx.BeginInvoke(new Func<bool>(() => this.AnularFactura())));
            }

            // The running totals are not cleared here; the next header zeroes them.
            resp = objElepos.CancelaCF();
            return resp;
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
            // Runs on the calling thread, with no form-thread check.
            resp = objElepos.TextoDNF(ref linea);
            return resp;
        }

        public override bool CierreDocumentoNOFiscal(string linea)
        {
            resp = objElepos.CerrarDNF();
            return resp;
        }

        public override string UltimoZ()
        {
            string rNumZ = string.Empty;

            if (Formaocx.InvokeRequired)
            {
                return (string)Formaocx.EndInvoke(Formaocx.BeginInvoke(new Func<string>(() => this.UltimoZ())));
            }
            
            // After LeeZ is called, the value returned is read from the control's rNumZ property.
            objElepos.LeeZ(ref rNumZ);
            
            return objElepos.rNumZ;
        }

        public override string UltimaFactura()
        {
            if (Formaocx.InvokeRequired)
            {
                return (string)Formaocx.EndInvoke(Formaocx.BeginInvoke(new Func<string>(() => this.UltimaFactura())));
            }

            // Read from a control property on the form's thread.
            return objElepos.UltimoCFAbierto;
        }

        public override string UltimaNC()
        {
            if (Formaocx.InvokeRequired)
            {
                return (string)Formaocx.EndInvoke(Formaocx.BeginInvoke(new Func<string>(() => this.UltimaNC())));
            }

            return objElepos.UltimaNCAbierta;
        }

        public override string SerialImpre()
        {
            if (Formaocx.InvokeRequired)
            {
                return (string)Formaocx.EndInvoke(Formaocx.BeginInvoke(new Func<string>(() => this.SerialImpre())));
            }

            return objElepos.Serial;
        }

        public override bool ProbarConexion()
        {
            try
            {
                // Any exception from LeeDatosFiscales is replaced by one with a fixed message; a
                // false result is returned without throwing. No form-thread check is made.
                resp = objElepos.LeeDatosFiscales();
                return resp;
            }
            catch (System.Exception)
            {
                throw new System.Exception("No se pudo establecer conexión con la Impresora Fiscal");
            }
        }

        /// <summary>
        /// The partial closes never send a surcharge, matching this answer.
        /// </summary>
        public override bool PermiteRecargoGlobal()
        {
            return false;
        }

        public override bool AbrirGaveta()
        {
            return true;
        }

        public override bool RenglonesComentario(string linea)
        {
            // Marshals to the form's thread, then returns true without sending anything.
            if (Formaocx.InvokeRequired)
            {
                return (bool)Formaocx.EndInvoke(Formaocx.BeginInvoke(new Func<bool>(() => this.RenglonesComentario(linea))));
            }
            return true;
        }

        public override bool ManejaComentario()
        {
            return false;
        }

        public override void imprimeComentarioFinal(string comentario, string vendedor, string turno, string num_fac, string caja, string sucursal, string supervisor, string items)
        {
            if (Formaocx.InvokeRequired)
            {
                Formaocx.EndInvoke(Formaocx.BeginInvoke(new Action(() => this.imprimeComentarioFinal(comentario, vendedor, turno, num_fac, caja, sucursal, supervisor, items))));
                // Returning after the marshaled call keeps the body from running a second time on
                // the calling thread.
                return;
            }

            // A custom block prints every linea under P700, one text line each, and the root must
            // be named exactly custom; otherwise each argument that isn't the empty string prints
            // in the order comentario, vendedor, turno, caja, sucursal, supervisor, items.
            if (comentario.ToLower().Contains("<custom>"))
            {
                XDocument xmlDoc = XDocument.Parse(comentario);

                var queryP700 = xmlDoc.Element("custom").Descendants("P700").Descendants("linea");
                foreach (XElement element in queryP700)
                {
                    String _comentario = element.Value;
                    resp = objElepos.TextoDNF(ref _comentario);
                }
            }
            else
            {
                
                String _comentario = string.Empty;
                if (comentario != string.Empty)
                {
                    _comentario = comentario;
                    resp = objElepos.TextoDNF(ref _comentario);
                }
                if (vendedor != string.Empty)
                {
                    _comentario = vendedor;
                    resp = objElepos.TextoDNF(ref _comentario);

                }
                if (turno != string.Empty)
                {
                    _comentario = turno;
                    resp = objElepos.TextoDNF(ref _comentario);
                }
                if (caja != string.Empty)
                {
                    _comentario = caja;
                    resp = objElepos.TextoDNF(ref _comentario);
                }
                if (sucursal != string.Empty)
                {
                    _comentario = sucursal;
                    resp = objElepos.TextoDNF(ref _comentario);
                    
                }
                if (supervisor != string.Empty)
                {
                    _comentario = supervisor;
                    resp = objElepos.TextoDNF(ref _comentario);
                }
                if (items != string.Empty)
                {
                    _comentario = items;
                    resp = objElepos.TextoDNF(ref _comentario);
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
            // Matches the three-decimal quantity strings the line methods build.
            return 3;
        }

        public override string ModoImpre()
        {
            throw new NotImplementedException();
        }

        public override string TotalFactEnCurso()
        {
            return ""; 
        }




    }
}
