/*
 * Drives a fiscal printer through the TM_FISCAL ActiveX control hosted on a FrmImpresoraOCX form,
 * implementing the Impresora command set. A sale runs as EncabezadoFactura to open the receipt,
 * RenglonesFactura for each line, CierreFacturaParcial to apply a global discount to the subtotal,
 * then CierreFacturaFinal to close. Returns follow the same pattern with EncabezadoDevolucion,
 * RenglonesDevolucion and CierreDevolucion. Most commands that touch the control first check
 * InvokeRequired and, when needed, rerun themselves on the form's thread. Header and footer text
 * may arrive as a <custom> XML block whose linea elements replace the plain arguments, and command
 * results are stored in the shared resp field as well as returned.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using AxTM_FISCAL;
namespace Impresora{
    public class MivolixPF220ocx: Impresora {
       #region Cmapos
        /// <summary>
        /// Result of the most recent printer command; each control-calling command assigns it as
        /// well as returning it, so a caller can read it after the call.
        /// </summary>
        public bool resp;
        public bool desc;
        /// <summary>
        /// Holds the last value produced by devolverTasa, shared across calls.
        /// </summary>
        public string lcadena;
        //indica si una transaccion se esta llevando acabo en la impresora fiscal
        public bool port_status;
        private static readonly string STATUS_OK = "OK";
        /// <summary>
        /// Form that hosts the axTM2001 ActiveX control; one is created with each instance, and its
        /// thread is the one every marshalled command runs on.
        /// </summary>
        public FrmImpresoraOCX Formaocx = new FrmImpresoraOCX();
        /// <summary>
        /// Serial port number, 1 unless the string constructor sets it; EncabezadoFactura copies it
        /// onto the control before opening an invoice.
        /// </summary>
        private short nPuerto = 1;
#endregion
        #region Constructores
        /// <summary>
        /// Keeps the default port 1 without writing it to the control; the control gets the port
        /// when EncabezadoFactura runs.
        /// </summary>
        public MivolixPF220ocx(){
        }

        /// <summary>
        /// The port is the number in the puerto argument, so "COM2" gives port 2.
        /// </summary>
        public MivolixPF220ocx(string puerto) {
            AxTM200 axTM2001 = Formaocx.axTM2001;

            // Replace is case-sensitive and Convert.ToInt32 throws FormatException when what
            // remains is not a number, so "com2" fails here; the result is narrowed to short and
            // stored both on the control and in nPuerto.
            axTM2001.NPuerto = nPuerto = (short)Convert.ToInt32(puerto.Replace("COM", ""));
        
        }
        #endregion
        #region Comandos
        //getter del modelo de la impre
        public override string Modelo() {
            return "Pnp PF220";
        }
        /// <summary>
        /// Reformats a numeric rate as at least two integer digits with no decimals, e.g. "12"
        /// stays "12", "8" becomes "08", "12.5" rounds to "12". A rate that does not parse is sent
        /// as exempt, "00".
        /// </summary>
        public string devolverTasa(string tasa) {
            decimal tasaDecimal;

            // TryParse uses the current culture's separators, so the same text can give different
            // rates on machines with different regional settings.
            if (decimal.TryParse(tasa, out tasaDecimal)) {
                // The "00" custom format drops the decimals and pads single digits, so 8 becomes
                // "08" and 16 stays "16"; the value is also kept in lcadena.
                lcadena = tasaDecimal.ToString("00");
            }
            else lcadena = "00";
            return lcadena;
        }
        /// <summary>
        /// Formats valor with exactly decimales fraction digits and a dot separator: 3.14159 with 2
        /// gives "3.14", and because the integer part uses "#", 0.5 with 2 gives ".50" with no
        /// leading zero.
        /// </summary>
        public static string devolverCatidadEnString(decimal valor, int decimales) {

            // Copies the current culture so that only its decimal separator changes, to a dot;
            // CurrentCulture itself is left as it is.
            System.Globalization.CultureInfo cInfo = new System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.LCID);
            cInfo.NumberFormat.NumberDecimalSeparator = ".";
            string format = "{0:#." + new string('0', decimales) + "}";
            // Rounds half away from zero first, so 2.345 with 2 decimals becomes 2.35 rather than
            // the 2.34 that Math.Round gives by default.
            format = string.Format(cInfo, format, Math.Round(valor, decimales, MidpointRounding.AwayFromZero));
            return format;

        }
        /// <summary>
        /// Turns a discount percentage into the remaining percentage, written as its integer part
        /// followed by exactly six fraction digits with no separator: a discount of 12.5 leaves
        /// 87.5, so ENTERO is 87, DECIMALES is 500000 and the result is "87500000".
        /// </summary>
        public string devolverDescuentoString(decimal valor) {
            int ENTERO = 0, DECIMALES = 0;
            valor = 100 - valor;
            // Rounding to six places makes the fraction times 1000000 a whole number, so the
            // truncation below loses nothing.
            valor = Math.Round(valor, 6);
            ENTERO = (int)(decimal.Truncate(valor));
            DECIMALES = (int)(decimal.Truncate((valor - ENTERO) * 1000000));

            string format = ENTERO.ToString();
            format += string.Format("{0:000000}", DECIMALES);
            return format;
        }

        /// <summary>
        /// Opens a fiscal invoice. Plain arguments are cut to 38 characters for the client name and
        /// 12 for the RIF before any XML is read, so values taken from a &lt;custom&gt; block are
        /// sent at their own length. Nfact_profit and telefono are cleared whatever the caller
        /// passes, so only the XML can set them.
        /// </summary>
        public override  bool EncabezadoFactura(string cliente,string rif,string direccion,string telefono,string Nfact_profit) {
            if (cliente.Length > 38) cliente = cliente.Substring(0,38);
            if (rif.Length > 12) rif = rif.Substring(0,12);
            Nfact_profit = string.Empty;
            telefono = string.Empty;
            string teextraC = string.Empty;
            // The marker test ignores case, so <CUSTOM> also triggers parsing of direccion; the
            // XML must have custom as its root element, because Element looks only at the root.
            if (direccion.ToLower().Contains("<custom>".ToLower())) {

                System.Xml.Linq.XDocument xe =
                parsearXml(direccion);

                // The I503 linea elements fill, in document order, the client name, RIF,
                // Nfact_profit, telefono and teextraC; a sixth or later line is read but not used,
                // and with fewer lines the remaining fields keep the values set above.
                int contador = 1;
                var em = from e in
                    xe.Element("custom").Descendants("I503").Descendants("linea")
                         select e;

                foreach (System.Xml.Linq.XElement xitem in em) {
                    if (contador == 1) cliente = xitem.Value;
                    else if (contador == 2) rif = xitem.Value;
                    else if (contador == 3) Nfact_profit = xitem.Value;
                    else if (contador == 4) telefono = xitem.Value;
                    else if (contador == 5) teextraC = xitem.Value;
                    contador++;
                }



            }

            // The ActiveX control is driven from the thread that created the form's handle. Invoke
            // reruns this method there and blocks until it returns, repeating the truncation and
            // XML steps on already-processed values with the same outcome.
            if(Formaocx.InvokeRequired){

                return (bool)Formaocx.Invoke((Func<bool>)(() => EncabezadoFactura(cliente,rif,direccion,telefono,Nfact_profit)));
            }


            AxTM200 axTM2001 = Formaocx.axTM2001;
            string sFACTURA = "FACT";
            var OCXState = axTM2001.OcxState;
            // Writes the stored port onto the control before the open, so instances built with the
            // parameterless constructor still use port 1.
            axTM2001.NPuerto = nPuerto;

            bool prueba = axTM2001.ObtenerSerial();
            // Opens the receipt with document type "FACT"; Nfact_profit fills two argument
            // positions and teextraC the last one.
            return resp = axTM2001.AbrirCF(ref cliente, ref rif, ref sFACTURA, ref Nfact_profit, ref telefono, ref Nfact_profit,ref teextraC );
        }
        
        /// <summary>
        /// Overload with fiscal-type fields; it answers true without contacting the printer.
        /// </summary>
        public override bool EncabezadoFactura(string cliente,string rif,string direccion,string telefono,string Nfact_profit,string tipo,string ncf,string exonerado) {
            return true;
        
        }
        /// <summary>
        /// Opens a credit note for a return. The same width limits apply, and here the I503 lines
        /// fill client, RIF, direccion and telefono; direccion is not sent to the printer and
        /// Ndevol is not used.
        /// </summary>
        public override bool EncabezadoDevolucion(string cliente,string rif,string direccion,string telefono,string Nfact_profit,string fechafact,string serial,string Ndevol) {
            if (cliente.Length > 38) cliente = cliente.Substring(0,38);
            if (rif.Length > 12) rif = rif.Substring(0,12);

            if (direccion.ToLower().Contains("<custom>".ToLower())) {

                System.Xml.Linq.XDocument xe =
                parsearXml(direccion);

                int contador = 1;
                var em = from e in
                             xe.Element("custom").Descendants("I503").Descendants("linea")
                         select e;

                foreach (System.Xml.Linq.XElement xitem in em) {
                    if (contador == 1) cliente = xitem.Value;
                    else if (contador == 2) rif = xitem.Value;
                    else if (contador == 3) direccion = xitem.Value;
                    else if (contador == 4) telefono = xitem.Value;
                    contador++;
                }



            }

            if (Formaocx.InvokeRequired) {

                return (bool)Formaocx.Invoke((Func<bool>)(() => EncabezadoDevolucion( cliente, rif, direccion, telefono, Nfact_profit, fechafact,serial,Ndevol)));
            }

           AxTM200 axTM2001 = Formaocx.axTM2001;
            string sNOTADECREDITO = "D";
            Nfact_profit = Nfact_profit.Trim();
            serial = serial.Trim();
            telefono = "";
            // Convert.ToDateTime reads fechafact with the current culture and throws
            // FormatException on text it cannot read, before anything is sent to the printer.
            DateTime fechacreacion=Convert.ToDateTime(fechafact);

            // Day and month are padded to two digits, but "0#" only pads, so a four-digit year
            // stays whole, giving day, month and full year in one string; the time below is hours
            // and minutes on a 24-hour clock.
            string sFecha = fechacreacion.Day.ToString("0#") + fechacreacion.Month.ToString("0#") + fechacreacion.Year.ToString("0#");
            string sHora = fechacreacion.Hour.ToString("0#") + fechacreacion.Minute.ToString("0#");
            //AbrirCF(ByVal sNombre As String, ByVal sRif As String, ByVal sDocumento As String, ByVal sFactAfecta As String, ByVal sSerial As String, ByVal sFechaFiscal As String, ByVal sHoraFiscal As String) As Boolean
            return resp = axTM2001.AbrirCF(ref cliente, ref rif, ref sNOTADECREDITO, ref Nfact_profit, ref serial, ref sFecha, ref sHora);
        }



        /// <summary>
        /// Overload with fiscal-type fields; it answers true without contacting the printer.
        /// </summary>
        public override bool EncabezadoDevolucion(string cliente,string rif,string direccion,string telefono,string Nfact_profit,string fechafact,string serial,string Ndevol,string tipo,string ncf,string ncf_afec,string exonerado,string Nfac_afec) {
            return true;
        }
        /// <summary>
        /// Issues the daily closing report. CierreDiario takes the report letter, "Z" here and "X"
        /// in ReporteX, which otherwise runs the same way.
        /// </summary>
        public override bool ReporteZ() {
            if (Formaocx.InvokeRequired) {

                return (bool)Formaocx.Invoke((Func<bool>)(() => ReporteZ()));
            }

            AxTM200 axTM2001 = Formaocx.axTM2001;
            string strReporte = "Z";
            return resp = axTM2001.CierreDiario(ref strReporte);
        }
        
        public override bool ReporteX() {
            if (Formaocx.InvokeRequired) {

                return (bool)Formaocx.Invoke((Func<bool>)(() => ReporteX()));
            }

            AxTM200 axTM2001 = Formaocx.axTM2001;
            string strReporte = "X";
            return resp = axTM2001.CierreDiario(ref strReporte);

        }
        /// <summary>
        /// Sends one sale line. Because the rate is normalized before the thread check, the
        /// marshalled rerun normalizes "16" to "16" again, which changes nothing. Only the
        /// description, quantity, price and rate reach the printer; codigo, descuento,
        /// montoDescuento and ComandoAux are not sent.
        /// </summary>
        public override bool RenglonesFactura(string tasa,decimal cantidad,decimal precio,string descripcion,string codigo,decimal descuento,decimal montoDescuento,Dictionary<String,String> ComandoAux) {
            tasa = devolverTasa(tasa);


            if (Formaocx.InvokeRequired) {

                return(bool)Formaocx.Invoke((Func<bool>)(() => RenglonesFactura( tasa, cantidad, precio, descripcion, codigo, descuento, montoDescuento, ComandoAux)));
            }

            AxTM200 axTM2001 = Formaocx.axTM2001;

            short sOperacion = 0;
            short sNrobloque = 0;

            // decimal.ToString uses the current culture, so the separator in price and quantity
            // follows regional settings, and the text keeps the decimal's own scale, e.g. 2.500
            // stays "2.500".
            string strprecio = precio.ToString();
            // Descriptions longer than 20 characters are cut to their first 20.
            if (descripcion.Length > 20) descripcion = descripcion.Substring(0, 20);

            string strcantidad = cantidad.ToString();
            //Item(ByVal sDescripcion As String, ByVal sOperacion As Double, ByVal sCantidad As String, ByVal sMonto As String, ByVal sTipoIVA As String, ByVal iTipoAjuste As Integer) As Boolean
            return resp = axTM2001.Item(ref descripcion, ref sOperacion,  ref strcantidad, ref strprecio, ref tasa, ref sNrobloque);
        }

        /// <summary>
        /// Return lines use the same Item call with the same codes as sale lines; they differ only
        /// in the document they are added to.
        /// </summary>
        public override bool RenglonesDevolucion(string tasa,decimal cantidad,decimal precio,string descripcion,string codigo,decimal descuento,Dictionary<String,String> ComandoAux) {
            tasa = devolverTasa(tasa);

            if (Formaocx.InvokeRequired) {

                return (bool)Formaocx.Invoke((Func<bool>)(() => RenglonesDevolucion(tasa, cantidad, precio, descripcion, codigo, descuento, ComandoAux)));
            }

            AxTM200 axTM2001 = Formaocx.axTM2001;

            short sOperacion = 0;
            short sNrobloque = 0;

            string strprecio = precio.ToString();
            if (descripcion.Length > 20) descripcion = descripcion.Substring(0, 20);

            string strcantidad = cantidad.ToString();
            //Item(ByVal sDescripcion As String, ByVal sOperacion As Double, ByVal sCantidad As String, ByVal sMonto As String, ByVal sTipoIVA As String, ByVal iTipoAjuste As Integer) As Boolean
            return resp = axTM2001.Item(ref descripcion, ref sOperacion, ref strcantidad, ref strprecio, ref tasa, ref sNrobloque);
        }
        
        /// <summary>
        /// Both partial-close entry points forward to CierreFacturaParcialInterno with an empty
        /// footer.
        /// </summary>
        public override bool CierreFacturaParcial3085(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo) {
            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
        }

        public override bool CierreFacturaParcial(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo) {
            return CierreFacturaParcialInterno(descuento,recargo,montoDdescuento,montoRecargo,string.Empty);
        }
        /// <summary>
        /// Applies a global percentage discount to the subtotal and then closes the subtotal. The
        /// recargo and monto arguments are not sent, and MensajeFooter is not used.
        /// </summary>
        public override bool CierreFacturaParcialInterno(decimal descuento,decimal recargo,decimal montoDdescuento,decimal montoRecargo,string MensajeFooter) { 

        if (Formaocx.InvokeRequired) {

            // The marshalled rerun goes through CierreFacturaParcial, which comes back here on the
            // form thread with an empty footer.
            return (bool)Formaocx.Invoke((Func<bool>)(() => CierreFacturaParcial(descuento,recargo,montoDdescuento,montoRecargo)));
        }

        AxTM200 axTM2001 = Formaocx.axTM2001;
            // The discount is sent as the remaining fraction of the subtotal: descuento 10 gives
            // 90 / 100 = 0.9, sent as "0.9" in the current culture's format, while descuento 0
            // sends "1" and leaves the subtotal unchanged.
            string Oper2 = ((100 - descuento) / 100).ToString();
            //' descuento al subtotal
            bool respDescuento = axTM2001.DescuentoCF(ref Oper2);
            //' Cierra factura
            return resp = respDescuento & axTM2001.CerrarCF_Parcial();
        }
        /// <summary>
        /// Closes the sale with a single CerrarCF call; the arguments, including payment forms and
        /// totals, are not sent.
        /// </summary>
        public override int CierreFacturaFinal(int tipo,string telef,string direc,string vendedor,string turno,string num_fac,string caja,string sucursal,string cajero,string totalItems,string vuelto,decimal totalPag,Dictionary<String,decimal> formPago) {

            if (Formaocx.InvokeRequired) {
                
                return (int)Formaocx.Invoke((Func<int>)(() => CierreFacturaFinal(tipo, telef, direc, vendedor, turno, num_fac, caja, sucursal, cajero, totalItems, vuelto, totalPag, formPago)));
            }

            AxTM200 axTM2001 = Formaocx.axTM2001;
            // The close reports 1 when the printer closed the receipt, else 0.
            resp = axTM2001.CerrarCF();


            return resp ? 1 : 0;
        }

        /// <summary>
        /// Closes a return with the same CerrarCF call as a sale, returning its result as a bool;
        /// the arguments are not used.
        /// </summary>
        public override bool CierreDevolucion(int tipo,string telef,string direc,string vendedor,string turno,string num_fac,string caja,string sucursal,string cajero,string totalItems,string vuelto) {
            if (Formaocx.InvokeRequired) {

                return (bool)Formaocx.Invoke((Func<bool>)(() => CierreDevolucion( tipo, telef, direc, vendedor, turno, num_fac, caja, sucursal, cajero, totalItems, vuelto)));
            }
            AxTM200 axTM2001 = Formaocx.axTM2001;
            return resp = axTM2001.CerrarCF();
        }
        /// <summary>
        /// Sends a line like RenglonesFactura but with sNrobloque -1 instead of 0; the other codes,
        /// the 20-character limit and the unsent arguments match.
        /// </summary>
        public override bool DevuelveRenglon(string tasa,decimal cantidad,decimal precio,string descripcion,string codigo,decimal descuento) {
            tasa = devolverTasa(tasa);
            if (Formaocx.InvokeRequired) {

                return (bool)Formaocx.Invoke((Func<bool>)(() => DevuelveRenglon( tasa,  cantidad,  precio,  descripcion,  codigo,  descuento)));
            }
            AxTM200 axTM2001 = Formaocx.axTM2001;
            short sOperacion = 0;
            short sNrobloque = -1;
            string strprecio = precio.ToString();
            if (descripcion.Length > 20) descripcion = descripcion.Substring(0, 20);

            string strcantidad = cantidad.ToString();
            return resp = axTM2001.Item(ref descripcion, ref sOperacion,  ref strcantidad, ref strprecio, ref tasa, ref sNrobloque);
        }        
        /// <summary>
        /// Cancels the open receipt through CancelaCF.
        /// </summary>
        public override bool AnularFactura() {
            if(Formaocx.InvokeRequired) {

                return (bool)Formaocx.Invoke((Func<bool>)(() => AnularFactura()));
            }

            AxTM200 axTM2001 = Formaocx.axTM2001;
            return resp = axTM2001.CancelaCF();
        }

        public void otrometodo() {
        }
        public override string Modelo2() {
            return string.Empty;
        }
        /// <summary>
        /// Capability answers that callers read to choose their flow: per-line discounts are
        /// reported as unsupported, while a global discount and partial returns are reported as
        /// supported.
        /// </summary>
        public override bool PermiteDescRenglon() {
            return false;
        }

        public override bool PermiteDescGlobal() {
            return true;
        }
        public override bool CapacidadDevuelveRparcial() {
            return true;
        }
        /// <summary>
        /// The non-fiscal document methods answer true without contacting the printer.
        /// </summary>
        public override bool AbreDocumentoNOFiscal() {
            return true;
        }
        public override bool RenglonDocumentoNOFiscal(string linea) {
            return true;
        }
        public override bool CierreDocumentoNOFiscal(string linea) {
            return true;
        }
        /// <summary>
        /// Runs the status query with "N" and returns Resp_12 from it; resp records whether the
        /// query succeeded, and the string is returned either way.
        /// </summary>
        public override string UltimoZ() {
            if (Formaocx.InvokeRequired) {

                return (string)Formaocx.Invoke((Func<string>)(() => UltimoZ()));
            }

            AxTM200 axTM2001 = Formaocx.axTM2001;
            string strReporte = "N";
            resp = axTM2001.Status(ref strReporte);

            string respuesta = axTM2001.Resp_12;

            return respuesta;
           
         }
        
        /// <summary>
        /// Runs the same status query but reads Resp_10, repeating the query up to seven more times
        /// while it comes back null or empty, so a caller waits for at most eight queries and may
        /// still receive an empty value.
        /// </summary>
        public override string UltimaFactura() {
            if (Formaocx.InvokeRequired) {

                return (string)Formaocx.Invoke((Func<string>)(() => UltimaFactura()));
            }

            AxTM200 axTM2001 = Formaocx.axTM2001;
            string strReporte = "N";
            resp = axTM2001.Status(ref strReporte);

            string respuesta = axTM2001.Resp_10;
          
            int contador = 0;
            while (string.IsNullOrEmpty(respuesta) && contador < 7) {
                resp = axTM2001.Status(ref strReporte);
                respuesta = axTM2001.Resp_10;
                contador++;
            }
            return respuesta;
        }
        
        /// <summary>
        /// Returns EstadoFiscal_1 from the "N" status query as text.
        /// </summary>
        public override string UltimaNC() {
            if (Formaocx.InvokeRequired) {

                return (string)Formaocx.Invoke((Func<string>)(() => UltimaNC()));
            }

            AxTM200 axTM2001 = Formaocx.axTM2001;
            string strReporte = "N";
            resp = axTM2001.Status(ref strReporte);
            string respuesta = axTM2001.EstadoFiscal_1.ToString();

            return respuesta;
        }
        
        /// <summary>
        /// The half-second pause runs before the thread check, so a call from another thread sleeps
        /// once there and again when the marshalled rerun reaches this line, about one second in
        /// all.
        /// </summary>
        public override string SerialImpre() {
            System.Threading.Thread.Sleep(500);

            if (Formaocx.InvokeRequired) {

                return (string)Formaocx.Invoke((Func<string>)(() => SerialImpre()));
            }
            AxTM200 axTM2001 = Formaocx.axTM2001;
            resp = axTM2001.ObtenerSerial();
            // Resp_3 is read after ObtenerSerial whether or not resp reports success.
            string serial = axTM2001.Resp_3;
            return serial;

        }
        /// <summary>
        /// Uses the result of ObtenerSerial as the connection test; unlike the other commands it
        /// calls the control on the calling thread without checking InvokeRequired.
        /// </summary>
        public override bool ProbarConexion() {
            AxTM200 axTM2001 = Formaocx.axTM2001;
            bool prueba = axTM2001.ObtenerSerial();
            return prueba;
        }
        public override bool PermiteRecargoGlobal() {
            return false;
        }
        /// <summary>
        /// Answers true without contacting the printer.
        /// </summary>
        public override bool AbrirGaveta() {
            return true;
        }
        /// <summary>
        /// Prints one free-text line through ExtraItem with block 0.
        /// </summary>
        public override bool RenglonesComentario(string linea) {

            if (Formaocx.InvokeRequired) {

                return (bool)Formaocx.Invoke((Func<bool>)(() => RenglonesComentario(linea)));
            }
                 AxTM200 axTM2001 = Formaocx.axTM2001;
                short Nbloque = 0;
            return resp = axTM2001.ExtraItem(ref linea, ref  Nbloque);
        }
        public override bool ManejaComentario() {
            return false;
        }
        /// <summary>
        /// Prints the closing comment. A &lt;custom&gt; block is split into its P503 linea elements
        /// and each is printed as its own ExtraItem line; otherwise the whole comment goes out as
        /// one line. The ExtraItem results are not kept, so the method reports nothing, and the
        /// other arguments are not used.
        /// </summary>
        public override void imprimeComentarioFinal(string comentario, string vendedor, string turno, string num_fac, string caja, string sucursal, string supervisor, string items) {
            if (Formaocx.InvokeRequired) {

                Formaocx.Invoke((Action)(() => imprimeComentarioFinal(comentario, vendedor, turno, num_fac, caja, sucursal, supervisor, items)));
                return;
            }
            AxTM200 axTM2001 = Formaocx.axTM2001;
            short Nbloque = 0;
            // Only the comment is lowercased here, so the marker match still ignores case.
            if (comentario.ToLower().Contains("<custom>")) {

                System.Xml.Linq.XDocument xe =
                parsearXml(comentario);


                var em = from e in
                             xe.Element("custom").Descendants("P503").Descendants("linea")
                         select e;

                foreach (System.Xml.Linq.XElement xitem in em) {
                    string retorna = xitem.Value;
                    axTM2001.ExtraItem(ref retorna, ref  Nbloque);
                }
                        

            }
            else axTM2001.ExtraItem(ref comentario, ref  Nbloque);


        }
        public override bool ManejaComentarioFinal() {
            return true;
        }
        public override bool CierreDevolucionParcial(decimal descuento,decimal recargo,decimal montoDescuento,decimal montoRecargo) {
            return true;
        }
        public override short TipoComentarioRenglon() {
            return (short)3;
            
        }
        /// <summary>
        /// Reprint requests by fiscal number answer true without sending anything to the printer.
        /// </summary>
        public override bool ReimprimirFactura(string sNumeroFiscal) {
            return true;
        }
        public override bool ReimprimirNotaDeCredito(string sNumeroFiscal) {
            
            return true;
        }
        public override bool ReimprimeFactura() {
            return true;
        }
        public override bool ReimprimeNotaDeCredito() {
            return false;
        }

        public override bool Permite100x100DescRenglon() {
            return false;
        }

        /// <summary>
        /// Quantities are handled with three decimals.
        /// </summary>
        public override int DecimalesCantidad() {
            return 3;
        }

        public override string TotalFactEnCurso() {
            return "";
        }

        public override bool LimpiaBuffer() {
            return true;
        }

        public override string[] MensajeError() {
            throw new NotImplementedException();
        }

        public override bool ErrorEstatus() {
            throw new NotImplementedException();
        }

        public override string ModoImpre() {
            throw new NotImplementedException();
        }
        #endregion
        #region Metodos
        /// <summary>
        /// Parses XML text into an XDocument. With DtdProcessing.Prohibit, a document containing a
        /// DOCTYPE throws XmlException, and the null resolver stops external references from being
        /// fetched; whitespace-only text nodes are dropped. Malformed input also throws, and the
        /// exception reaches the header or comment method that called this.
        /// </summary>
        private static System.Xml.Linq.XDocument parsearXml(string xml) {
            System.Xml.XmlReaderSettings settings = new System.Xml.XmlReaderSettings();
            settings.DtdProcessing = System.Xml.DtdProcessing.Prohibit;
            settings.XmlResolver = null;
            settings.IgnoreWhitespace = true;
            using (System.Xml.XmlReader reader = System.Xml.XmlReader.Create(new System.IO.StringReader(xml), settings)) {
                return System.Xml.Linq.XDocument.Load(reader);
            }
        }
    #endregion
    }
}
