/*
 * Drives a fiscal printer through one static Tfhka link by turning the document requests of the
 * Impresora base class into text commands sent with SendCmd. A sale starts with EncabezadoFactura,
 * which reopens the port and sends the customer lines and the document type. Then RenglonesFactura
 * runs once per item, CierreFacturaParcial optionally applies a global discount or surcharge and
 * sends "w", and CierreFacturaFinal sends the payments and the closing commands. Credit notes
 * follow the same order with EncabezadoDevolucion, RenglonesDevolucion, CierreDevolucionParcial
 * and CierreDevolucion. The command methods keep the last command in lcadena and the printer's
 * answer in port_status, and several failure paths throw exceptions whose text ObtenerError builds
 * from ReadFpStatus. The status queries upload a report into nombre.txt in the working directory
 * and cut fields at fixed positions from its first line.
 */
namespace Impresora
{
    using TorvaLix;
    using ImpresoraFiscalSS;
    using Microsoft.Win32;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Resources;
    using System.Threading;
    using TfhkaNet;
    using TFHKADIR;
    using VmaxComVe;
    using System.Xml.Linq;

    /// <summary>
    /// Clase Impresora TFHKA350StarDom.
    /// </summary>
    public class TFHKA350StarDom : Impresora
    {
        /// <summary>
        /// Port name used by the constructor and again every time EncabezadoFactura,
        /// EncabezadoDevolucion or ProbarConexion closes and reopens the link; the parameterless
        /// constructor sets it to COM1.
        /// </summary>
        private string puertoImpresora;
        /// <summary>
        /// Holds the command being built; each command method overwrites it before sending, so its
        /// value after a call is the last command that method sent.
        /// </summary>
        public string lcadena;
        public string lcadena2;
        public string lcadena3;
        /// <summary>
        /// Result of the most recently assigned SendCmd call; many methods return it as their own
        /// result, so it reflects only their last command and earlier results are overwritten
        /// unchecked.
        /// </summary>
        public bool port_status;

        /// <summary>
        /// Static, so every instance of this class sends through the same link object, and the one
        /// created by the latest constructor call is the one in use.
        /// </summary>
        public static TFHKADIR.Tfhka Mi_Enlace;

        /// <summary>
        /// Constructor Clase sin parámetros.
        /// </summary>
        public TFHKA350StarDom()
            : this("COM1")
        {
        }

        public TFHKA350StarDom(string puerto)
        {
            this.PuertoImpresora = puerto;
            // Because Mi_Enlace is static, this replaces the link used by every existing instance
            // as well, not just this one.
            Mi_Enlace = new TFHKADIR.Tfhka(puerto);
        }

        public override short LargoComentReng
        {
            get
            {
                // Forty characters is also the width the headers use when they split a long
                // address across two printer lines.
                return 40;
            }
        }

        /// <summary>
        /// Obtiene el Puerto del Impresor Fiscal.
        /// </summary>
        /// <value>Puerto del Impresor Fiscal.</value>
        public string PuertoImpresora
        {
            get
            {
                return this.puertoImpresora;

            }

            set
            {
                this.puertoImpresora = value;

            }
        }

        /// <summary>
        /// Devuelve el Modelo del Impresor Fiscal.
        /// </summary>
        /// <returns>Modelo del Impresor Fiscal.</returns>
        public override string Modelo()
        {
            return "TFHKDOMSRP350START";
        }

        /// <summary>
        /// Envía la Cabecera de la Factura.
        /// </summary>
        /// <param name="cliente">Razón Social del Cliente.</param>
        /// <param name="rif">RIF del Cliente.</param>
        /// <param name="direccion">Dirección del Cliente.</param>
        /// <param name="telefono">Teléfono del Cliente.</param>
        /// <param name="Nfact_profit">Número de la Factura.</param>
        /// <param name="tipo">Tipo de Factura B o A.</param>
        /// <param name="ncf">Número de Registro Fiscal.</param>
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string tipo, string ncf, string exonerado)
        {
            try
            {
                // Closing before opening means the header always starts on a connection freshly
                // opened on PuertoImpresora, whether or not an earlier document left the link
                // open.
                Mi_Enlace.CloseFpctrl();
                Mi_Enlace.OpenFpctrl(this.PuertoImpresora);
                // AbrirGaveta sends no command here and always returns true, so this call has no
                // effect on the printer.
                this.AbrirGaveta();

                //Envía Nombre, RIF y Dirección del Cliente.
                if (!(cliente.Trim().Length > 30))
                    this.lcadena = "iS0" + cliente.Trim();
                else
                    this.lcadena = "iS0" + cliente.Trim().Substring(0, 30);
                // Sends the trimmed customer name cut to its first 30 characters; any overflow is
                // sent below on its own line.
                this.port_status = Mi_Enlace.SendCmd(this.lcadena);

                // The RIF is trimmed and cut to 11 characters before being sent with the "iR0"
                // prefix.
                if (rif.Trim().Length > 11)
                    this.lcadena = "iR0" + rif.Trim().Substring(0, 11);
                else
                    this.lcadena = "iR0" + rif.Trim();
                this.port_status = Mi_Enlace.SendCmd(this.lcadena);

                // A trimmed name of 45 characters goes out as its first 30 on the "iS0" line and
                // the remaining 15 on this "i00" line; names of 30 or fewer characters send no
                // "i00" line.
                if (cliente.Trim().Length > 30)
                    {
                    this.lcadena = "i00" + cliente.Trim().Substring(30, cliente.Trim().Length - 30);
                    this.port_status = Mi_Enlace.SendCmd(this.lcadena);
                }
                // The fiscal registration number is sent trimmed, without any length check.
                this.lcadena = "F" + ncf.Trim();
                this.port_status = Mi_Enlace.SendCmd(this.lcadena);

                // An address containing "<custom>" (matched case-insensitively) is read as XML
                // that supplies the header lines; any other address is printed with the phone and
                // invoice number.
                if (!direccion.ToLower().Contains("<custom>"))
                {

                    // The length test and the slices both use the trimmed address.
                    if (direccion.Trim().Length > 40)
                    {
                        // A 55-character trimmed address prints its first 40 characters on "i01"
                        // and the remaining 15 on "i02", which pushes the phone to "i03" and the
                        // number to "i04"; the second slice takes all the remaining characters,
                        // however many there are.
                        this.lcadena = "i01" + direccion.Trim().Substring(0, 40);
                        this.port_status = Mi_Enlace.SendCmd(this.lcadena);
                        this.lcadena = "i02" + direccion.Trim().Substring(40, direccion.Trim().Length - 40);
                        this.port_status = Mi_Enlace.SendCmd(this.lcadena);
                        this.lcadena = "i03Tlf: " + telefono;
                        this.port_status = Mi_Enlace.SendCmd(this.lcadena);
                        this.lcadena = "i04Número: " + Nfact_profit;
                        this.port_status = Mi_Enlace.SendCmd(this.lcadena);
                    }
                    else
                    {
                        // With 40 or fewer characters the address fits on "i01", so phone and
                        // number move up to "i02" and "i03".
                        this.lcadena = "i01" + direccion.Trim();
                        this.port_status = Mi_Enlace.SendCmd(this.lcadena);
                        this.lcadena = "i02Tlf: " + telefono;
                        this.port_status = Mi_Enlace.SendCmd(this.lcadena);
                        this.lcadena = "i03Número: " + Nfact_profit;
                        this.port_status = Mi_Enlace.SendCmd(this.lcadena);
                    }
                }
                else
                {

                    // Parse needs the whole address to be well-formed XML; a parse failure, or a
                    // root element not named custom (Element then returns null), raises an
                    // exception that the catch below turns into one carrying the printer status
                    // text.
                    XDocument loadedData = XDocument.Parse(direccion);

                    int i = 1;
                    // Descendants searches at any depth, so linea elements anywhere under I100 are
                    // used; only when I100 yields none are the linea elements under I101 taken
                    // instead.
                    var fieldNames = loadedData.Element("custom").Descendants("I100").Descendants("linea");

                    if (fieldNames.Count() == 0)
                        fieldNames = loadedData.Element("custom").Descendants("I101").Descendants("linea");

                    foreach (var legStep in fieldNames)
                    {
                        // The "0#" format gives two digits, so the first three linea values go out
                        // as "i01", "i02" and "i03" followed by each element's text.
                        this.lcadena = "i" + i.ToString("0#") + legStep.Value;
                        this.port_status = Mi_Enlace.SendCmd(this.lcadena);
                        i++;                        
                    }
                }

                //Indica el tipo de Factura B/Fiscal
                if (tipo.Trim().Equals("1") && exonerado.Trim().ToUpper().Equals("V"))
                    tipo = "4";
                // Before sending, tipo "1" together with exonerado "V" (trimmed, any case) becomes
                // "4"; every other tipo is sent trimmed behind "/".
                this.lcadena = "/" + tipo.Trim();
                this.port_status = Mi_Enlace.SendCmd(this.lcadena);
            }
            catch (Exception)
            {
                // Any exception inside the header, from SendCmd, substring work or XML parsing, is
                // replaced by one whose message is the printer status and error text; the original
                // message is not kept.
                throw new Exception(this.ObtenerError());
            }

            // Only the last command, the "/" document type, decides this check, since the earlier
            // results were overwritten without being tested.
            if (!this.port_status)
                throw new Exception(this.ObtenerError());
            return this.port_status;
        }
        /// <summary>
        /// This shorter overload sends nothing and reports success.
        /// </summary>
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit)
        { return true; }

        /// <summary>
        /// Imprime Reporte Z.
        /// </summary>
        /// <returns>Indica si el Reporte no tuvo Errores</returns>
        public override bool ReporteZ()
        {
            try
            {
                // The Z report result is stored, then the calling thread is blocked for 3000 ms
                // whether or not the command succeeded.
                this.port_status = Mi_Enlace.SendCmd("I0Z0");//Comando de Zeta

                System.Threading.Thread.Sleep(3000); //Pausa en milisegundos
            }
            catch (Exception e)
            {
                // Rethrows with only the message text, so the original exception type and stack
                // trace are not passed on.
                throw new Exception(e.Message);
            }

            return this.port_status;
        }

        /// <summary>
        /// Imprime Reporte X.
        /// </summary>
        /// <returns>Indica si el Reporte no tuvo errores.</returns>
        public override bool ReporteX()
        {
            // Unlike ReporteZ, there is no pause and a false result is returned rather than
            // thrown.
            this.port_status = Mi_Enlace.SendCmd("I0X");
            return this.port_status;
        }

        /// <summary>
        /// Envía los Renglones de la Factura.
        /// </summary>
        /// <param name="tasa">Tasa de BackOffice</param>
        /// <param name="cantidad">Cantidad del Producto.</param>
        /// <param name="precio">Precio del Producto.</param>
        /// <param name="descripcion">Descripción del Producto.</param>
        /// <param name="codigo">Código del Producto</param>
        /// <param name="descuento">Descuento del Producto.</param>
        public override bool RenglonesFactura(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, decimal montoDescuento, Dictionary<string, string> ComandoAux)
        {

            String EntAmount = "00000000";  // Enteros del Precio
            String DecAmount = "0000000000"; // Decimales del precio
            decimal Amount = 0;
            double TaxAmount = 0;
            String DesPorcentaje = "0000";  //Porcetaje de Descuento
            int Aux = 0;
            int aux = 0;
            string Cantidad = String.Empty;
            String Precio = String.Empty;

            string ITBIS;

            // Define de acuerdo a la tasa del producto 
            if (ComandoAux.Count > 0)
            {
                // When ComandoAux has entries, its TASA value becomes the rate prefix (a space if
                // the key is missing) and tasa is ignored; otherwise tasa is used only if it is
                // one of ! " # $ %, else a space. ComandoAux must not be null, because Count is
                // read first.
                if (ComandoAux.ContainsKey("TASA"))
                    this.lcadena = ComandoAux["TASA"].ToString();
                else
                    this.lcadena = " ";

                if (ComandoAux.ContainsKey("CFG_ITBIS"))
                    ITBIS = ComandoAux["CFG_ITBIS"].ToString();
                else
                    ITBIS = "0";
            }
            else if (tasa.Trim() == "!" || tasa.Trim() == "\"" || tasa.Trim() == "#" || tasa.Trim() == "$" || tasa.Trim() == "%")
            {
                this.lcadena = tasa.Trim();
            }
            else
            {
                this.lcadena = " ";
            }

            // Quantity becomes six integer digits and three truncated fraction digits: 2.5 gives 2
            // and 500, so "000002500"; 1.2345 gives "000001234" because the fourth decimal is
            // dropped, which matches the three decimals DecimalesCantidad reports.
            Aux = (int)decimal.Truncate(cantidad);
            aux = (int)decimal.Truncate((cantidad - Aux) * 1000);
            Cantidad = String.Format("{0:000000}", Aux);
            Cantidad += String.Format("{0:000}", aux);

            // Price becomes eight integer digits and two truncated cent digits: 12.345 gives 12
            // and 34, so "0000001234".
            Aux = (int)decimal.Truncate(precio);
            aux = (int)decimal.Truncate((precio - Aux) * 100);
            Precio = String.Format("{0:00000000}", Aux);
            Precio += String.Format("{0:00}", aux);

            //Calculo de los enteros del precio
            Amount = cantidad * 1000;
            EntAmount += Amount.ToString();

            //Calculo para los decimales del precio
            DecAmount += TaxAmount.ToString();

            // Padding to 37 and then cutting to 36 leaves the description at exactly 36
            // characters, whether the trimmed text was shorter or longer.
            descripcion = descripcion.Trim().PadRight(37, ' ');

            // The item command is the rate prefix, the 10-digit price, the 9-digit quantity, the
            // product code between "|" separators and the 36-character description; price 12.34,
            // quantity 2 and rate " " start as " 0000001234000002000|".
            this.lcadena += Precio + Cantidad + "|" + codigo + "|" + (descripcion.Length>36? descripcion.Substring(0,36): descripcion);

            this.port_status = Mi_Enlace.SendCmd(this.lcadena);

            // A positive line discount sends "p-" and a negative one sends "p+", with the absolute
            // value as two integer and two cent digits: 5.5 gives "p-0550"; values of 100 or more
            // give three integer digits, as {0:00} does not cut.
            if (descuento != 0)
            {
                this.lcadena = descuento > 0 ? "p-" : "p+";
                descuento = Math.Abs(descuento);
                Aux = (int)decimal.Truncate(descuento);
                aux = (int)decimal.Truncate((descuento - Aux) * 100);
                Cantidad = String.Format("{0:00}", Aux);
                Cantidad += String.Format("{0:00}", aux);
                descuento *= 100;
                DesPorcentaje = descuento.ToString();
                DesPorcentaje = "0000" + DesPorcentaje;
                this.lcadena += Cantidad;
                this.port_status = Mi_Enlace.SendCmd(this.lcadena);
            }
            // When a discount was sent, the returned status is that of the discount command, not
            // of the item line.
            return this.port_status;
        }


        /// <summary>
        /// Recargo parcial.
        /// </summary>
        /// <param name="descuento">Descuento Aplicado a la Factura.</param>
        /// <param name="recargo">Recargo Aplicado a la Factura.</param>
        public override bool CierreFacturaParcial3085(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            // Both public partial-close entry points forward to the same routine with an empty
            // footer message.
            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
        }
        public override bool CierreFacturaParcial(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
        }
        public override bool CierreFacturaParcialInterno(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo, string MensajeFooter)
        {
            int Aux = 0;
            int aux = 0;
            string Recargo = string.Empty;
            // Nothing but "w" is sent unless the discount or the surcharge is positive; otherwise
            // "3" is sent first and then only the net difference, so descuento 10 with recargo 2.5
            // sends "p-" with 7.5, and equal values send "p-0000".
            if (descuento > 0 || recargo > 0)
            {
                this.lcadena = "3";
                this.port_status = Mi_Enlace.SendCmd(this.lcadena);

                if (recargo > descuento)
                {
                    this.lcadena = "p+";
                    recargo -= descuento;
                }
                else
                {
                    this.lcadena = "p-";
                    recargo = descuento - recargo;
                }

                // Here lowercase aux holds the integer part and Aux the cents, the reverse of
                // RenglonesFactura; 7.5 formats as "07" and "50", giving "p-0750".
                aux = (int)decimal.Truncate(recargo);
                Aux = (int)decimal.Truncate((recargo - aux) * 100);
                Recargo = String.Format("{0:00}", aux);
                Recargo += String.Format("{0:00}", Aux);
                String DesPorcentaje = "0000";
                recargo *= 100;
                DesPorcentaje = recargo.ToString();
                DesPorcentaje = "0000" + DesPorcentaje;
                this.lcadena += Recargo;
                this.port_status = Mi_Enlace.SendCmd(this.lcadena);
            }

            // "w" is sent even when no adjustment was made, and its result is not stored; the
            // returned status therefore comes from the adjustment command, or from whatever an
            // earlier call left in port_status.
            this.lcadena = "w";
            Mi_Enlace.SendCmd(this.lcadena); 
            return this.port_status;
        }

        public override int CierreFacturaFinal(int tipo, string telef, string direc,
                                               string vendedor, string turno, string num_fac,
                                               string caja, string sucursal, string cajero,
                                               string totalItems, string vuelto, decimal totalPag, Dictionary<string, decimal> formPago)
        {
            // The amounts are turned into strings with the current culture and parsed back with it
            // in CierreFacturaFinalS; formPago must not be null here, since it is enumerated
            // before any check.
            Dictionary<string, string> Dicc = new Dictionary<string, string>();

            foreach (var item in formPago)
                Dicc.Add(item.Key, item.Value.ToString());

            return CierreFacturaFinalS(tipo, telef, direc, vendedor, turno, num_fac, caja, sucursal, cajero, totalItems, vuelto, totalPag, Dicc);        
        }

        /// <summary>
        /// Envía las formas de pago y cierra la factura.
        /// </summary>
        private int CierreFacturaFinalS(int tipo, string telef, string direc,
                                    string vendedor, string turno, string num_fac,
                                    string caja, string sucursal, string cajero,
                                    string totalItems, string vuelto, decimal totalPag, Dictionary<string, string> formPago)
        {
            int Aux = 0;
            int aux = 0;
            string Pago = string.Empty;

            if (formPago != null)
            {
                // Only the keys "01", "02", "03", "05" and "08" are sent, in that order, and each
                // only if its amount is above zero; 150.75 under "01" becomes "201" followed by
                // "0000000150" and "75". Any other key is ignored.
                if (formPago.ContainsKey("01") && formPago["01"] != null && decimal.Parse(formPago["01"]) > 0)
                {
                    Aux = (int)decimal.Truncate(decimal.Parse(formPago["01"]));
                    aux = (int)decimal.Truncate((decimal.Parse(formPago["01"]) - Aux) * 100);
                    Pago = String.Format("{0:0000000000}", Aux);
                    Pago += String.Format("{0:00}", aux);

                    this.port_status = Mi_Enlace.SendCmd("201" + Pago);
                    // A rejected payment throws at once with the status text, so the payments
                    // after it and the closing commands are not sent.
                    if (!this.port_status)
                        throw new Exception(this.ObtenerError());
                }
                if (formPago.ContainsKey("02") && formPago["02"] != null && decimal.Parse(formPago["02"]) > 0)
                {
                    Aux = (int)decimal.Truncate(decimal.Parse(formPago["02"]));
                    aux = (int)decimal.Truncate((decimal.Parse(formPago["02"]) - Aux) * 100);
                    Pago = String.Format("{0:0000000000}", Aux);
                    Pago += String.Format("{0:00}", aux);

                    this.port_status = Mi_Enlace.SendCmd("202" + Pago);
                    if (!this.port_status)
                        throw new Exception(this.ObtenerError());
                }
                if (formPago.ContainsKey("03") && formPago["03"] != null && decimal.Parse(formPago["03"]) > 0)
                {
                    Aux = (int)decimal.Truncate(decimal.Parse(formPago["03"]));
                    aux = (int)decimal.Truncate((decimal.Parse(formPago["03"]) - Aux) * 100);
                    Pago = String.Format("{0:0000000000}", Aux);
                    Pago += String.Format("{0:00}", aux);

                    this.port_status = Mi_Enlace.SendCmd("203" + Pago);
                    if (!this.port_status)
                        throw new Exception(this.ObtenerError());
                }
                if (formPago.ContainsKey("05") && formPago["05"] != null && decimal.Parse(formPago["05"]) > 0)
                {
                    Aux = (int)decimal.Truncate(decimal.Parse(formPago["05"]));
                    aux = (int)decimal.Truncate((decimal.Parse(formPago["05"]) - Aux) * 100);
                    Pago = String.Format("{0:0000000000}", Aux);
                    Pago += String.Format("{0:00}", aux);

                    this.port_status = Mi_Enlace.SendCmd("205" + Pago);
                    if (!this.port_status)
                        throw new Exception(this.ObtenerError());
                }
                if (formPago.ContainsKey("08") && formPago["08"] != null && decimal.Parse(formPago["08"]) > 0)
                {
                    Aux = (int)decimal.Truncate(decimal.Parse(formPago["08"]));
                    aux = (int)decimal.Truncate((decimal.Parse(formPago["08"]) - Aux) * 100);
                    Pago = String.Format("{0:0000000000}", Aux);
                    Pago += String.Format("{0:00}", aux);

                    this.port_status = Mi_Enlace.SendCmd("208" + Pago);
                    if (!this.port_status)
                        throw new Exception(this.ObtenerError());
                }
            }

            // The result of "101" is not checked; only the following "199" decides whether the
            // close throws.
            Mi_Enlace.SendCmd("101");

            // Cierra el renglon, emite los Datos del Comprador
            this.port_status = Mi_Enlace.SendCmd("199");
            if (!this.port_status)
                throw new Exception(this.ObtenerError());

            // This returns 1 when the printer accepted the payments and the closing command.
            return 1;
        }

        /// <summary>
        /// Cierra la factura cuando es una Devolución.
        /// </summary>
        /// <param name="tipo">Tipo de Factura.</param>
        /// <param name="telef">Teléfono del Cliente.</param>
        /// <param name="direc">Dirección del Cliente.</param>
        /// <param name="vendedor">Vendedor.</param>
        /// <param name="turno">Turno de Trabajo.</param>
        /// <param name="num_fac">Número de Factura</param>
        /// <param name="caja">Número de Caja</param>
        /// <param name="sucursal">Sucursal</param>
        /// <param name="cajero">Cajero.</param>
        /// <returns>Indica si el Cierre Completo fué Exitoso.</returns>
        public override bool CierreDevolucion(int tipo, string telef, string direc,
                                              string vendedor, string turno, string num_fac,
                                              string caja, string sucursal, string cajero,
                                              string totalItems, string vuelto)
        {
            // Sends only the "199" close that CierreFacturaFinalS also sends last, with no payment
            // commands; a rejected command throws with the status text rather than returning
            // false.
            this.lcadena = "199";
            this.port_status = Mi_Enlace.SendCmd(this.lcadena);
            if (!this.port_status)
                throw new Exception(this.ObtenerError());
            return true;
        }

        public string quita(string cadena)
        {
            return string.Empty;
        }

        /// <summary>
        /// Devuelve el Status del Impresor.
        /// </summary>
        /// <returns>Status del Impresor Fiscal.</returns>
        public override string Modelo2()
        {
            // This string has the layout CierreFacturaFinalS builds for a "01" amount: "201", then
            // "0000000030" and "00", that is 30.00; the send result is returned as the text "True"
            // or "False".
            this.lcadena = "201000000003000";
            this.port_status = Mi_Enlace.SendCmd(this.lcadena);
            return this.port_status.ToString();
        }

        /// <summary>
        /// Imprime la Cabecera cuando es una Devolución.
        /// </summary>
        /// <param name="cliente">Nombre del Cliente.</param>
        /// <param name="rif">RIF del cliente.</param>
        /// <param name="direccion">Dirección del Cliente.</param>
        /// <param name="telefono">Teléfono del Cliente.</param>
        /// <param name="Nfact_profit">Número de la Factura.</param>
        /// <param name="fechafact">Fecha de la Factura.</param>
        /// <param name="serial">Serial del Impresor Fiscal</param>
        /// <param name="Ndevol">Número de la Devolución.</param>
        /// <returns>Indica si la Cabecera fué Impresa.</returns>
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono,
                                                  string Nfact_profit, string fechafact, string serial, string Ndevol,
                                                  string tipo, string ncf, string ncf_afec, string exonerado, string Nfac_afec)
        {
            try
            {
                // Unlike EncabezadoFactura, the credit-note header reopens the port without
                // calling AbrirGaveta.
                Mi_Enlace.CloseFpctrl();
                Mi_Enlace.OpenFpctrl(this.PuertoImpresora);

                //Envía Nombre, RIF y Dirección del Cliente.
                if (!(cliente.Trim().Length > 30))
                    this.lcadena = "iS0" + cliente.Trim();
                else
                    this.lcadena = "iS0" + cliente.Trim().Substring(0, 30);
                this.port_status = Mi_Enlace.SendCmd(this.lcadena);

                if (rif.Trim().Length > 11)
                    this.lcadena = "iR0" + rif.Trim().Substring(0, 11);
                else
                    this.lcadena = "iR0" + rif.Trim();
                this.port_status = Mi_Enlace.SendCmd(this.lcadena);

                if (cliente.Trim().Length > 30)
                    {
                    this.lcadena = "i00" + cliente.Trim().Substring(30, cliente.Trim().Length - 30);
                    this.port_status = Mi_Enlace.SendCmd(this.lcadena);
                }
                this.lcadena = "F" + ncf.Trim();
                this.port_status = Mi_Enlace.SendCmd(this.lcadena);

                // After the credit note's own fiscal number, the trimmed number of the affected
                // document is sent with the "iF0" prefix.
                lcadena = "iF0" + ncf_afec.Trim();
                this.port_status = Mi_Enlace.SendCmd(this.lcadena);

                String Cad = "";

                // Cad holds enough zeros to make Cad plus Nfact_profit 16 characters: "1234" gets
                // 12 zeros. A number longer than 16 characters gives PadRight a negative width,
                // which throws and ends in the status-text exception below.
                Cad = "".PadRight(16 - Nfact_profit.Length, '0');

                if (!direccion.ToLower().Contains("<custom>"))
                {
                    if (direccion.Trim().Length > 40)
                    {
                        // The long-address layout fills header lines "i01" to "i09"; the short one
                        // below shifts everything up one line and ends at "i08".
                        this.lcadena = "i01" + direccion.Trim().Substring(0, 40);
                        this.port_status = Mi_Enlace.SendCmd(this.lcadena);
                        this.lcadena = "i02" + direccion.Trim().Substring(40, direccion.Trim().Length - 40);
                        this.port_status = Mi_Enlace.SendCmd(this.lcadena);
                        this.lcadena = "i03Tlf: " + telefono;
                        this.port_status = Mi_Enlace.SendCmd(this.lcadena);
                        this.lcadena = "i04Devol: " + Ndevol;
                        this.port_status = Mi_Enlace.SendCmd(this.lcadena);
                        this.lcadena = "i05Datos factura afectada: ";
                        this.port_status = Mi_Enlace.SendCmd(this.lcadena);
                        lcadena = "i06NIF: " + serial + Cad + Nfact_profit;
                        this.port_status = Mi_Enlace.SendCmd(this.lcadena);
                        this.lcadena = "i07Serial: " + serial;
                        this.port_status = Mi_Enlace.SendCmd(this.lcadena);
                        // fechafact needs at least 10 characters: a 14-character value
                        // ABCDEFGHIJKLMN prints as ABCDEFGHIJ, a space, then KLMN; a shorter value
                        // throws inside the try and is reported with the status text.
                        this.lcadena = "i08Fecha: " + fechafact.Substring(0, 10) + " " + fechafact.Substring(10, fechafact.Length - 10);
                        this.port_status = Mi_Enlace.SendCmd(this.lcadena);
                        this.lcadena = "i09Fact#: " + Nfac_afec;
                        this.port_status = Mi_Enlace.SendCmd(this.lcadena);
                    }
                    else
                    {
                        this.lcadena = "i01" + direccion.Trim();
                        this.port_status = Mi_Enlace.SendCmd(this.lcadena);
                        this.lcadena = "i02Tlf: " + telefono;
                        this.port_status = Mi_Enlace.SendCmd(this.lcadena);
                        this.lcadena = "i03devol: " + Ndevol;
                        this.port_status = Mi_Enlace.SendCmd(this.lcadena);
                        this.lcadena = "i04Datos factura afectada: ";
                        this.port_status = Mi_Enlace.SendCmd(this.lcadena);
                        lcadena = "i05NIF: " + serial + Cad + Nfact_profit;
                        this.port_status = Mi_Enlace.SendCmd(this.lcadena);
                        this.lcadena = "i06Serial: " + serial;
                        this.port_status = Mi_Enlace.SendCmd(this.lcadena);
                        this.lcadena = "i07Fecha: " + fechafact.Substring(0, 10) + " " + fechafact.Substring(10, fechafact.Length - 10);
                        this.port_status = Mi_Enlace.SendCmd(this.lcadena);
                        this.lcadena = "i08Fact#: " + Nfac_afec;
                        this.port_status = Mi_Enlace.SendCmd(this.lcadena);
                    }
                }
                else
                {
                    XDocument loadedData = XDocument.Parse(direccion);

                    int i = 1;
                    var fieldNames = loadedData.Element("custom").Descendants("I100").Descendants("linea");
                    if (fieldNames.Count() == 0)
                        fieldNames = loadedData.Element("custom").Descendants("I101").Descendants("linea");

                    foreach (var legStep in fieldNames)
                    {
                        this.lcadena = "i" + i.ToString("0#") + legStep.Value;
                        this.port_status = Mi_Enlace.SendCmd(this.lcadena);
                        i++;
                    }

                    // After the XML lines, the affected invoice number goes on the next numbered
                    // line, so three linea elements produce "i01" to "i03" and then "i04" with
                    // Nfac_afec.
                    lcadena = "i" + i.ToString("0#") + Nfac_afec;
                    this.port_status = Mi_Enlace.SendCmd(this.lcadena);
                }


                // tipo "3" together with exonerado "V" (trimmed, any case) becomes "5"; other tipo
                // values are sent trimmed behind "/".
                if (tipo.Trim().Equals("3") && exonerado.Trim().ToUpper().Equals("V"))
                    tipo = "5";
                //Indica el tipo de Nota de Credito
                this.lcadena = "/" + tipo.Trim();
                this.port_status = Mi_Enlace.SendCmd(this.lcadena);
            }
            catch (Exception)
            {
                throw new Exception(this.ObtenerError());
            }

            if (!this.port_status)
                throw new Exception(this.ObtenerError());

            return this.port_status;
        }

        /// <summary>
        /// This shorter overload sends nothing and reports success.
        /// </summary>
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol)
        { return true; }

        /// <summary>
        /// Impresión de los Renglones cuando es una Devolución.
        /// </summary>
        /// <param name="tasa">Tipo de Tasa de IVA</param>
        /// <param name="cantidad">Cantidad de productos.</param>
        /// <param name="precio">Precio de los productos.</param>
        /// <param name="descripcion">Descripción del Producto.</param>
        /// <param name="codigo">Código del producto.</param>
        /// <param name="descuento">Descuento del producto.</param>
        /// <returns>Indica si el Renglón no tuvo errores.</returns>
        public override bool RenglonesDevolucion(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, Dictionary<string, string> ComandoAux)
        {
            // Credit-note lines reuse the invoice item command with a zero discount amount, so the
            // rate, price, quantity and description encodings are the same as for a sale.
            this.port_status = this.RenglonesFactura(tasa, cantidad, precio, descripcion, codigo, descuento, 0,ComandoAux);
            return this.port_status;
        }

        public override bool DevuelveRenglon(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento)
        {
            String EntAmount = "00000000";  // Enteros del Precio
            String DecAmount = "0000000000"; // Decimales del precio
            decimal Amount = 0;
            double TaxAmount = 0;
            String DesPorcentaje = "0000";  //Porcetaje de Descuento
            int Aux = 0;
            int aux = 0;
            string Cantidad = String.Empty;
            String Precio = String.Empty;
            this.lcadena = string.Empty;

            // Define de acuerdo a la tasa del producto 
            decimal l = Convert.ToDecimal(tasa);
            if (l == 12 || l == 16)
                this.lcadena = "¡";
            else if (l == 8)
                this.lcadena = "¢";
            else if (l == 22)
                this.lcadena = "£";
            else
                this.lcadena += (char)Convert.ToInt32("A0", 16);

            // A negative quantity is made positive, so -2.5 is encoded the same as 2.5.
            if (cantidad < 0)
                cantidad *= -1;

            Aux = (int)decimal.Truncate(cantidad);
            aux = (int)decimal.Truncate((cantidad - Aux) * 1000);
            // This quantity uses five integer digits and three fraction digits, eight in all, one
            // fewer than RenglonesFactura: 2.5 becomes "00002500".
            Cantidad = String.Format("{0:00000}", Aux);
            Cantidad += String.Format("{0:000}", aux);

            Aux = (int)decimal.Truncate(precio);
            aux = (int)decimal.Truncate((precio - Aux) * 100);
            Precio = String.Format("{0:00000000}", Aux);
            Precio += String.Format("{0:00}", aux);

            //Calculo de los enteros del precio
            Amount = cantidad * 1000;
            EntAmount += Amount.ToString();

            //Calculo para los decimales del precio
            DecAmount += TaxAmount.ToString();

            descripcion = descripcion.Trim().PadRight(37, ' ');

            // The command carries no product code and no "|" separators: rate character, 10-digit
            // price, 8-digit quantity and the 36-character description.
            this.lcadena += Precio + Cantidad + (descripcion.Length > 36? descripcion.Substring(0,36): descripcion);
            this.port_status = Mi_Enlace.SendCmd(this.lcadena);
            return this.port_status;
        }

        /// <summary>
        /// Envía un Limpiar Buffer, para limpiar la Impresora antes de comenzar la transacción.
        /// </summary>
        /// <returns>Indica si el Buffer se limpió.</returns>
        public override bool LimpiaBuffer()
        {
            // The send result is returned as is; no exception is raised when the printer rejects
            // it.
            this.lcadena = "e";
            this.port_status = Mi_Enlace.SendCmd(this.lcadena);
            return this.port_status;
        }

        /// <summary>
        /// Anula la Factura que se estaba imprimiendo.
        /// </summary>
        /// <returns>Indica si la Factura fué Anulada.</returns>
        public override bool AnularFactura()
        {
            // Like LimpiaBuffer, a rejected "7" returns false instead of throwing.
            this.lcadena = "7";
            this.port_status = Mi_Enlace.SendCmd(this.lcadena);
            return this.port_status;
        }

        /// <summary>
        /// Indica si la Impresora maneja Descuento en Renglones.
        /// </summary>
        /// <returns>True si maneja descuento de Renglones.</returns>
        public override bool PermiteDescRenglon()
        {
            return true;
        }

        /// <summary>
        /// Indica si la Impresora maneja Descuento Global en la Factura.
        /// </summary>
        /// <returns>True si maneja Descuento Global.</returns>
        public override bool PermiteDescGlobal()
        {
            return true;
        }

        /// <summary>
        /// Indica si la Impresora maneja Devoluciones Parciales.
        /// </summary>
        /// <returns>True si maneja Devoluciones Parciales.</returns>
        public override bool CapacidadDevuelveRparcial()
        {
            return false;
        }

        /// <summary>
        /// Imprime la Cabecera para Documentos No Fiscales.
        /// </summary>
        /// <returns>Indica si la Cabecera fue Impresa.</returns>
        public override bool AbreDocumentoNOFiscal()
        {
            // Opens the document with a fixed first line sent under the same "800" prefix that
            // RenglonDocumentoNOFiscal uses for each line.
            this.lcadena = "800Documento No Fiscal";
            this.port_status = Mi_Enlace.SendCmd(this.lcadena);
            return this.port_status;
        }

        /// <summary>
        /// Imprime Renglones para Documentos No Fiscales.
        /// </summary>
        /// <param name="linea">Contenido de la Línea.</param>
        /// <returns>Indica si la Línea fue Impresa.</returns>
        public override bool RenglonDocumentoNOFiscal(String linea)
        {
            // The line text is sent unchanged behind "800", with no trimming or length limit.
            this.lcadena = "800" + linea;
            this.port_status = Mi_Enlace.SendCmd(this.lcadena);
            return this.port_status;
        }

        /// <summary>
        /// Imprime Cierre para Documentos No Fiscales.
        /// </summary>
        /// <returns>Indica si el Cierre fue Impreso.</returns>
        public override bool CierreDocumentoNOFiscal(String linea)
        {
            // The closing line uses the "810" prefix instead of "800"; the text is sent unchanged.
            this.lcadena = "810" + linea;
            this.port_status = Mi_Enlace.SendCmd(this.lcadena);
            return this.port_status;
        }

        /// <summary>
        /// Devuelve el último Número de Reporte Z.
        /// </summary>
        /// <returns>Número de Reporte Z.</returns>
        public override string UltimoZ()
        {
            // Every status query writes its report to nombre.txt, resolved against the current
            // working directory, so each call replaces the file left by the previous one.
            this.port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            if (!this.port_status)
                throw new Exception(this.ObtenerError());
            using (System.IO.StreamReader Archivo = new System.IO.StreamReader("nombre.txt"))
            {
                string Lectura = null;
                // Every "S" in the first line is removed before slicing, so the offset 101 counts
                // positions in the shortened line; a line too short for the slice throws.
                Lectura = Archivo.ReadLine().Replace("S", "");
                return Lectura.Substring(101, 4);
            }
        }

        /// <summary>
        /// Devuelve el último Número de Factura.
        /// </summary>
        /// <returns>Número de la última Factura.</returns>
        public override string UltimaFactura()
        {
            this.port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            if (!this.port_status)
                throw new Exception(this.ObtenerError());
            using (System.IO.StreamReader Archivo = new System.IO.StreamReader("nombre.txt"))
            {
                string Lectura = null;
                Lectura = Archivo.ReadLine().Replace("S", "");
                // Same S1 report and the same removal of every "S"; the last invoice number is the
                // 8 characters starting at offset 71 of the shortened line.
                return Lectura.Substring(71, 8);
            }
        }

        /// <summary>
        /// Devuelve el último Número de Nota de Crédito.
        /// </summary>
        /// <returns>Número de la última Nota de Crédito.</returns>
        public override string UltimaNC()
        {
            this.port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            if (!this.port_status)
                throw new Exception(this.ObtenerError());
            using (System.IO.StreamReader Archivo = new System.IO.StreamReader("nombre.txt"))
            {
                string Lectura = null;
                Lectura = Archivo.ReadLine();
                // Here the slice is taken from the raw line first and the "S" characters are
                // removed afterwards, so offset 46 counts positions in the unmodified line and the
                // result can be shorter than 8 characters.
                return Lectura.Substring(46, 8).Replace("S", "");
            }
        }

        /// <summary>
        /// Devuelve el Serial del Impresor.
        /// </summary>
        /// <returns>Serial del Impresor Fiscal.</returns>
        public override string SerialImpre()
        {
            this.port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            if (!this.port_status)
                throw new Exception(this.ObtenerError());
            using (System.IO.StreamReader Archivo = new System.IO.StreamReader("nombre.txt"))
            {
                string Lectura = null;
                Lectura = Archivo.ReadLine().Replace("S", "");
                // Positions again count in the line after every "S" is removed; the serial is the
                // 6 characters from offset 116.
                return Lectura.Substring(116, 6);
            }
        }

        /// <summary>
        /// Devuelve el status del Impresor.
        /// </summary>
        /// <returns>Status del Impresor.</returns>
        public override string ModoImpre()
        {
            this.port_status = Mi_Enlace.UploadReportCmd("S3", "nombre.txt");
            if (!this.port_status)
                throw new Exception(this.ObtenerError());
            using (System.IO.StreamReader Archivo = new System.IO.StreamReader("nombre.txt"))
            {
                string Lectura = null;
                Lectura = Archivo.ReadLine();
                // Uses the S3 report with no "S" removal; the status is the 2 characters at offset
                // 92 of the raw first line.
                return Lectura.Substring(92, 2);
            }
        }

        /// <summary>
        /// Devuelve el Monto de la Factura que está Imprimiendo.
        /// </summary>
        /// <returns>Monto de la Factura en Curso.</returns>
        public override string TotalFactEnCurso()
        {
            this.port_status = Mi_Enlace.UploadReportCmd("S2", "nombre.txt");
            if (!this.port_status)
                throw new Exception(this.ObtenerError());
            using (System.IO.StreamReader Archivo = new System.IO.StreamReader("nombre.txt"))
            {
                string Lectura = null;
                Lectura = Archivo.ReadLine();
                // Uses the S2 report with no "S" removal; the amount is returned as the raw 13
                // characters at offset 52, not parsed as a number.
                return Lectura.Substring(52, 13);
            }
        }

        /// <summary>
        /// Prueba la Conexión entre el Impresor y la PC.
        /// </summary>
        /// <returns>Indica si no hubo errores en la Conexión.</returns>
        public override bool ProbarConexion()
        {
            try
            {
                Mi_Enlace.CloseFpctrl();
                Mi_Enlace.OpenFpctrl(this.PuertoImpresora);
                // Reopens the port before checking, so a successful test leaves the link open on
                // PuertoImpresora.
                return Mi_Enlace.CheckFprinter();
            }
            catch (ArgumentNullException)
            {
                // Only these two exception types become false; any other exception from the link
                // reaches the caller.
                return false;
            }
            catch (ObjectDisposedException)
            {
                return false;
            }
        }

        /// <summary>
        /// Returns the first iLongitud characters, copied one at a time; a length above the
        /// string's length gives an empty string rather than the whole text, so "ABC" with 5 gives
        /// "" while "ABC" with 2 gives "AB". Zero or a negative length also gives an empty string.
        /// </summary>
        public string FuncionLeft(string sCadena, int iLongitud)
        {
            string sSubCadena = string.Empty;

            if (iLongitud > sCadena.Length)
            {
                return string.Empty;
            }
            else
            {
                for (int iCont = 0; iCont < iLongitud; iCont++)
                {
                    sSubCadena += sCadena[iCont].ToString();
                }
                return sSubCadena;
            }
        }

        /// <summary>
        /// Indica si la Impresora maneja Recargo Globar en la Factura.
        /// </summary>
        /// <returns></returns>
        public override bool PermiteRecargoGlobal()
        {
            return true;
        }

        /// <summary>
        /// No envía ningún comando a la Gaveta.
        /// </summary>
        /// <returns>Siempre True.</returns>
        public override bool AbrirGaveta()
        {
            return true;
        }

        /// <summary>
        /// Imprimir Comentarios.
        /// </summary>
        /// <param name="linea">Línea del Comentario.</param>
        /// <returns>Indica si el Comando no tuvo errores.</returns>
        public override bool RenglonesComentario(String linea)
        {
            // Sends the comment behind "@" without cutting it to LargoComentReng; the result is
            // stored in port_status but true is returned regardless.
            this.port_status = Mi_Enlace.SendCmd("@" + linea);
            return true;
        }

        /// <summary>
        /// Indica si Maneja Comentario.
        /// </summary>
        /// <returns>True si Maneja Comentario.</returns>
        public override bool ManejaComentario()
        {
            return true;
        }

        public override bool ManejaComentarioFinal()
        {
            return false;
        }

        public override void imprimeComentarioFinal(string comentario, string vendedor, string turno, string num_fac, string caja, string sucursal, string supervisor, string items)
        {
            throw new NotImplementedException("imprimeComentarioFinal");
        }

        public override string[] MensajeError()
        {
            throw new NotImplementedException("MensajeError");
        }

        /// <summary>
        /// Aplica Descuento y Recargo en devoluciones Parciales.
        /// </summary>
        /// <param name="descuento">Descuento de la Devolución.</param>
        /// <param name="recargo">Recargo de la Devolución.</param>
        /// <returns>Indica si el Comando no tuvo errores.</returns>
        public override bool CierreDevolucionParcial(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo)
        {
            // Same net discount and surcharge logic as CierreFacturaParcialInterno, including "3"
            // before the adjustment, but no "w" follows; if neither value is positive nothing is
            // sent and the earlier port_status is returned.
            int Aux = 0;
            int aux = 0;
            string Recargo = string.Empty;            
            if (descuento > 0 || recargo > 0)
            {
                this.lcadena = "3";
                this.port_status = Mi_Enlace.SendCmd(this.lcadena);

                if (recargo > descuento)
                {
                    this.lcadena = "p+";
                    recargo -= descuento;
                }
                else
                {
                    this.lcadena = "p-";
                    recargo = descuento - recargo;
                }

                aux = (int)decimal.Truncate(recargo);
                Aux = (int)decimal.Truncate((recargo - aux) * 100);
                Recargo = String.Format("{0:00}", aux);
                Recargo += String.Format("{0:00}", Aux);
                String DesPorcentaje = "0000";
                recargo *= 100;
                DesPorcentaje = recargo.ToString();
                DesPorcentaje = "0000" + DesPorcentaje;
                this.lcadena += Recargo;
                this.port_status = Mi_Enlace.SendCmd(this.lcadena);
            }

            return this.port_status;
        }

        private string ObtenerError()
        {
            // Maps the two-character status code at the start of the printer's status string to a
            // description; an unknown code leaves the description null, which prints as empty
            // text.
            Dictionary<string, string> Estatus = new Dictionary<string, string>
            {
                { "00", "Status Desconocido" },
                { "01", "En Modo Prueba y en Espera" },
                { "02", "En Modo Prueba y Emisión de Documentos Fiscales" },
                { "03", "En Modo Prueba y Emisión de Documentos No Fiscales" },
                { "04", "En Modo Fiscal y en Espera" },
                { "05", "En Modo Fiscal y Emisión de Documentos Fiscales" },
                { "06", "En Modo Fiscal y Emisión de Documentos No Fiscales" },
                { "07", "En Modo Fiscal y Cercana Carga Completa De La Memoria Fiscal Y en Espera" },
                { "08", "En Modo Fiscal y Cercana Carga Completa De La Memoria Fiscal Y en Emisión de Documentos Fiscales" },
                { "09", "En Modo Fiscal y Cercana Carga Completa De La Memoria Fiscal Y en Emisión de Documentos No Fiscales" },
                { "10", "En Modo Fiscal y Carga Completa De La Memoria Fiscal Y en Espera" },
                { "11", "En Modo Fiscal y Carga Completa De La Memoria Fiscal Y en Emisión de Documentos Fiscales" },
                { "12", "En Modo Fiscal y Carga Completa De La Memoria Fiscal Y en Emisión de Documentos No Fiscales" }
            };

            // Error codes are matched after trimming the five-character field, so "80" with
            // padding still matches; "00" is listed, so a printer without errors reports "No hay
            // Error".
            Dictionary<string, string> ErroresFiscales = new Dictionary<string, string>
            {
                { "00", "No hay Error" },
                { "01", "Fin en la Entrega de papel" },
                { "02", "Error de índole Mecánico en la entrega de Papel" },
                { "03", "Fin en la Entrega de papel y Error Mecánico" },
                { "80", "Comando Invalido / Valor Invalido" },
                { "84", "Tasa Invalida" },
                { "88", "No hay Asignadas Directivas" },
                { "92", "Comando Invalido" },
                { "96", "Error Fiscal" },
                { "100", "Error de la Memoria Fiscal" },
                { "108", "Memoria Fiscal llena" },
                { "112", "Buffer Completo (Debe enviar el Comando de Reinicio)" },
                { "128", "Error en la Comunicación" },
                { "137", "No Hay Respuesta" },
                { "144", "Error LRC" },
                { "145", "Error Interno API" },
                { "153", "Error en la Apertura del Archivo" },
            };

            Mi_Enlace.ReadFpStatus();  //Consulta del status de error y fiscal
            string Status_Impresora = Mi_Enlace.Status_Error.Trim();
            // The trimmed status string must have at least 7 characters: two for the status code
            // and five for the error code, otherwise Substring throws from here.
            string Codigo_de_Estatus = Status_Impresora.Substring(0, 2);
            string Codigo_de_Error = Status_Impresora.Substring(2, 5).Trim();
            string pStatus = string.Empty;
            Estatus.TryGetValue(Codigo_de_Estatus, out pStatus);
            string pError = string.Empty;
            ErroresFiscales.TryGetValue(Codigo_de_Error, out pError);

            //Se retorna el Estatus y el Error
            return "Estado: " + Codigo_de_Estatus + ".  " + pStatus + ".  Error: "
                + Codigo_de_Error + ".   " + pError;
        }

        public override bool ErrorEstatus()
        {
            // Unlike ObtenerError's table, this one has no "00" entry, so a code that means no
            // error, or any unlisted code, falls through to true.
            Dictionary<string, string> ErroresFiscales = new Dictionary<string, string>
            {
                { "01", "Fin en la Entrega de papel" },
                { "02", "Error de índole Mecánico en la entrega de Papel" },
                { "03", "Fin en la Entrega de papel y Error Mecánico" },
                { "80", "Comando Invalido / Valor Invalido" },
                { "84", "Tasa Invalida" },
                { "88", "No hay Asignadas Directivas" },
                { "92", "Comando Invalido" },
                { "96", "Error Fiscal" },
                { "100", "Error de la Memoria Fiscal" },
                { "108", "Memoria Fiscal llena" },
                { "112", "Buffer Completo (Debe enviar el Comando de Reinicio)" },
                { "128", "Error en la Comunicación" },
                { "137", "No Hay Respuesta" },
                { "144", "Error LRC" },
                { "145", "Error Interno API" },
                { "153", "Error en la Apertura del Archivo" },
            };

            Mi_Enlace.ReadFpStatus();  //Consulta del status de error y fiscal

            // This reads the error code differently from ObtenerError: it splits Status_Error on
            // single spaces and takes the third field untrimmed, which needs at least two spaces;
            // only a field equal to a listed key throws ErrorStatusException with that
            // description.
            if (ErroresFiscales.Keys.Count(a => a == Mi_Enlace.Status_Error.Split(' ')[2]) > 0)
                throw new ErrorStatusException(ErroresFiscales[Mi_Enlace.Status_Error.Split(' ')[2]]);

            return true;
        }
        

        public override short TipoComentarioRenglon()
        {
            return 1;
        }
           

        public override bool ReimprimirFactura(string sNumeroFiscal)
        {
            // Characters 1 to 7 of the fiscal number are taken, skipping the first, and repeated
            // twice: "X0001234" gives "RF00012340001234". The input needs at least 8 characters or
            // Substring throws.
            sNumeroFiscal = sNumeroFiscal.Substring(1, 7);
            lcadena = "RF" + sNumeroFiscal + sNumeroFiscal;
            this.port_status = Mi_Enlace.SendCmd(this.lcadena);
            return this.port_status;
        }

        public override bool ReimprimirNotaDeCredito(string sNumeroFiscal)
        {
            // Same slicing as ReimprimirFactura, behind "RC": "X0001234" gives "RC00012340001234".
            sNumeroFiscal = sNumeroFiscal.Substring(1, 7);
            lcadena = "RC" + sNumeroFiscal + sNumeroFiscal;
            this.port_status = Mi_Enlace.SendCmd(this.lcadena);
            return this.port_status;
        }
  
        /// <summary>
        /// These two methods send no command and always return true; reprinting by number goes
        /// through ReimprimirFactura and ReimprimirNotaDeCredito.
        /// </summary>
        public override bool ReimprimeFactura()
        {
            return true;
        }

        public override bool ReimprimeNotaDeCredito()
        {
            return true;
        }

        public override bool Permite100x100DescRenglon()
        {
            return true;
        }

        public override int DecimalesCantidad()
        {
           // Three quantity decimals, which is the number of fraction digits RenglonesFactura and
           // DevuelveRenglon keep when they encode a quantity.
           return 3 ;
        }
    }
}
