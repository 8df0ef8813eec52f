/*
 * Drives a fiscal printer through the TfhkaNet Tfhka link by building text commands and sending
 * them with SendCmd, one per header line, item, discount, payment and closing step. A sale runs in
 * order: cargarConfiguracionImpresora sets the static digit counts used to format item, discount
 * and payment amounts, validarTasas checks the printer's tax rates against the system and records
 * the rate prefixes, then a header method, item methods, an optional partial close and a final
 * close follow. All instances share the static Mi_Enlace link and status snapshots. Most methods
 * keep the last command in lcadena and its result in port_status, which they return. When a
 * checked command fails, ObtenerError turns the printer's status and error codes into readable
 * text, which is thrown as an exception.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using TfhkaNet.IF.VE;
using System.Threading;
using TfhkaNet.IF;

namespace Impresora
{
    /// <summary>
    /// Implements the Impresora contract for one printer model, with three kinds of override:
    /// command senders, fixed capability answers, and status readers built on GetS1PrinterData and
    /// GetS3PrinterData.
    /// </summary>
    public class TFHKA_SRP_2204 : Impresora
    {
        #region "Variables de Clase"

        /// <summary>
        /// Port name used by every method that reopens the link (both header methods and
        /// ProbarConexion); the constructor sets it through PuertoImpresora.
        /// </summary>
        private string puertoImpresora;

        /// <summary>
        /// Result of the OpenFpCtrl call made in the constructor.
        /// </summary>
        private bool Respuesta;

        /// <summary>
        /// Text of the command most recently built; methods overwrite it before each SendCmd, so it
        /// carries no meaning from one call to the next.
        /// </summary>
        public string lcadena;

        public string lcadena2;

        public string lcadena3;

        /// <summary>
        /// Result of the latest SendCmd. Many methods return it without checking each command, so
        /// it reflects only their last send. Methods that send only under a condition return
        /// whatever an earlier call left here when they send nothing.
        /// </summary>
        public bool port_status;

        /// <summary>
        /// Maps a system tax rate to the one-character prefix that a sale item starts with ("!",
        /// "\"", "#", or " " for 0.00); validarTasas rebuilds it from scratch on each run.
        /// </summary>
        private Dictionary<decimal, string> TasasImpuestosVenta;

        private Dictionary<decimal, string> TasasImpuestosDevoluciones;

        /// <summary>
        /// The eight static counts below are passed as the two digit arguments of
        /// DecimalToStringPrint for prices, quantities, discounts and payments. They start at 0 and
        /// are shared by all instances, so cargarConfiguracionImpresora must run before any item,
        /// discount or payment is formatted.
        /// </summary>
        public static Int32 pEnteraMonto;

        public static Int32 pDecimalMonto;

        public static Int32 pEnteraCantidad;

        public static Int32 pDecimalCantidad;

        public static Int32 pEnteraDescuento;

        public static Int32 pDecimalDescuento;

        public static Int32 pEnteraFormPago;

        public static Int32 pDecimalFormPago;
        #endregion

        /// <summary>
        /// Clase de Metodos Nativos de Impresora TFHKA SRP-2204
        /// </summary>

        #region "Publics"

        public static Tfhka Mi_Enlace;

        /// <summary>
        /// These status snapshots are static, and each Get...PrinterData call replaces them; the
        /// readers below fetch a fresh S1 every time rather than reuse an older one.
        /// </summary>
        public static S1PrinterData EstatusS1;

        public static S2PrinterData EstatusS2;

        public static S3PrinterData EstatusS3;

        /// <summary>
        /// Defaults to port "COM1".
        /// </summary>
        public TFHKA_SRP_2204()
            : this("COM1")
        {
        }

        /// <summary>
        /// Mi_Enlace is static, so building a new instance closes the link that any earlier
        /// instance opened and replaces it with a new Tfhka opened on this instance's port. From
        /// then on every instance sends through this last link.
        /// </summary>
        public TFHKA_SRP_2204(string puerto)
        {
            PuertoImpresora = puerto;
            if (Mi_Enlace != null)
                Mi_Enlace.CloseFpCtrl();
            Mi_Enlace = new Tfhka();
            Mi_Enlace.CloseFpCtrl();
            Respuesta = Mi_Enlace.OpenFpCtrl(puerto);
        }

        /// <summary>
        /// Comment lines are limited to 40 characters for this model.
        /// </summary>
        public override short LargoComentReng
        {
            get
            {
                return 40;
            }
        }

        public string PuertoImpresora
        {
            get
            {
                return puertoImpresora;
            }
            set
            {
                puertoImpresora = value;
            }
        }

        /// <summary>
        /// Este Metodo devuelve el modelo de la impresora
        /// </summary>
        /// <returns>Devuelve el modelo de la impresora</returns>
        public override string Modelo()
        {
            // Returns fixed text; the printer is not queried.
            return "TFHKVENSRP280-SRP812-HKA80";
        }

        /// <summary>
        /// Este Metodo determina el encabezado de cada impresion de factura
        /// </summary>
        /// <param name="Nfact_profit">Número de la Factura</param>
        /// <returns>Retorna true si el encabezado se imprimió correctamente y false si ocurrió un fallo en la impresora</returns>
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit)
        {
            try
            {
                // The link is closed and reopened on PuertoImpresora before each header, so every
                // invoice starts on a freshly opened connection to this instance's port.
                Mi_Enlace.CloseFpCtrl();
                Mi_Enlace.OpenFpCtrl(PuertoImpresora);

                // AbrirGaveta only returns true in this class, so no drawer command is sent here.
                AbrirGaveta();

                // A direccion containing "<custom>" in any letter case is parsed as an XML
                // document whose lines replace the fixed header; any other text is printed as a
                // plain address.
                if (!direccion.ToLower().Contains("<custom>"))
                {
                    string Cliente1 = string.Empty;
                    string Cliente2 = string.Empty;
                    cliente = cliente.Trim();
                    // Client names over 40 characters are split. A 50-character name gives
                    // Cliente1 = characters 0 to 38 (39 chars) and Cliente2 = the remaining 11,
                    // trimmed. A name of exactly 40 stays whole in Cliente1, and Cliente2 stays
                    // empty, so "i01" is still sent with no text.
                    if (cliente.Length <= 40)
                        Cliente1 = cliente.Trim().Substring(0, cliente.Length);
                    else
                    {
                        Cliente1 = cliente.Trim().Substring(0, 39);
                        Cliente2 = cliente.Trim().Substring(39, cliente.Length - Cliente1.Length).Trim();
                    }
                    // Only the result of the last of these six sends survives in port_status, and
                    // only that result is checked after the try block.
                    lcadena = "iS*" + Cliente1;
                    port_status = Mi_Enlace.SendCmd(lcadena);
                    lcadena = "i01" + Cliente2;
                    port_status = Mi_Enlace.SendCmd(lcadena);
                    lcadena = "i02C.I./R.I.F. : " + rif;
                    port_status = Mi_Enlace.SendCmd(lcadena);
                    lcadena = "i03" + direccion;
                    port_status = Mi_Enlace.SendCmd(lcadena);
                    lcadena = "i05Tlf: " + telefono;
                    port_status = Mi_Enlace.SendCmd(lcadena);
                    lcadena = "i06Número: " + Nfact_profit;
                    port_status = Mi_Enlace.SendCmd(lcadena);
                }
                else
                {
                    // The root element must be named exactly "custom" in lower case. Lines come
                    // from "linea" elements at any depth under "I100", or under "I101" when "I100"
                    // yields none.
                    XDocument xmlFactura = XDocument.Parse(direccion);
                    int linea = 1;
                    IEnumerable<XElement> lineasFactura = xmlFactura.Element("custom").Descendants("I100").Descendants("linea");
                    if (lineasFactura.Count() == 0)
                        lineasFactura = xmlFactura.Element("custom").Descendants("I101").Descendants("linea");

                    foreach (var unalinea in lineasFactura)
                    {
                        lcadena = "i" + linea.ToString("0#") + unalinea.Value;
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        linea++;
                    }
                }
            }
            catch (Exception ex)
            {
                // Any exception, XML parse errors included, is replaced by a new one whose message
                // is the printer status text from ObtenerError; the original message is not kept.
                throw (new Exception(ObtenerError()));
            }
            // Only the last header command's result decides success. A false result throws with
            // the printer status text, so a normal return is always true.
            if (!port_status)
                throw (new Exception(ObtenerError()));

            return port_status;
        }
        /// <summary>
        /// Accepts the extended header signature and returns true without sending anything.
        /// </summary>
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit,
            string tipo, string ncf, string exonerado)
        {
            return true;
        }

        /// <summary>
        /// Este Metodo imprime el Reporte Z
        /// </summary>
        /// <returns></returns>
        public override bool ReporteZ()
        {
            try
            {
                // The send result is returned only after a fixed three-second block of the calling
                // thread. A thrown exception is rethrown carrying only its message.
                port_status = Mi_Enlace.SendCmd("I0Z");
                // Waiting for the response.
                Thread.Sleep(3000);

                return port_status;
            }
            catch (Exception ex)
            {
                throw (new Exception(ex.Message));
            }
        }

        public override bool ReporteX()
        {
            // Returns the send result directly, without the pause ReporteZ adds.
            return Mi_Enlace.SendCmd("I0X");
        }

        public override bool RenglonesFactura(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento,
            decimal montoDescuento, Dictionary<string, string> ComandoAux)
        {
            string lcadena_Precio = string.Empty;
            string lCadena_Cantidad = string.Empty;

            int iimpuesto = 2;
            // ComandoAux must not be null, because ContainsKey is called on it before any other
            // check.
            if (ComandoAux.ContainsKey("FLAG1"))
                iimpuesto = Convert.ToInt32(ComandoAux["FLAG1"].ToString());

            // A non-empty ComandoAux takes over the rate prefix through "TASA". If "TASA" is
            // missing, the line goes out exempt.
            if (ComandoAux.Count > 0)
            {
                if (ComandoAux.ContainsKey("TASA"))
                    lcadena = ComandoAux["TASA"].ToString();
                else
                    lcadena = " ";

                if (ComandoAux.ContainsKey("FLAG1"))
                    iimpuesto = Convert.ToInt32(ComandoAux["FLAG1"].ToString());
            }
            else
                if (tasa.Trim() == "!" || tasa.Trim() == "\"" || tasa.Trim() == "#")
                lcadena = tasa.Trim();
            else
                lcadena = " ";

            // At this point lcadena holds a one-character rate prefix. With an empty ComandoAux, a
            // trimmed tasa of "!", "\"" or "#" (the prefixes validarTasas records for the G, R and
            // A rates) is kept, and any other value, such as "16", becomes the exempt " ". Price
            // and quantity are then appended, formatted with the digit counts set by
            // cargarConfiguracionImpresora.
            lcadena_Precio = DecimalToStringPrint(precio, pEnteraMonto, pDecimalMonto);
            lCadena_Cantidad = this.DecimalToStringPrint(cantidad, pEnteraCantidad, pDecimalCantidad);

            // The description is trimmed and padded to 37 characters, so the length test always
            // holds and exactly 36 characters go out. "Arroz" is sent followed by 31 spaces, and a
            // 50-character text is cut to its first 36.
            descripcion = descripcion.Trim().PadRight(37, ' ');
            lcadena = lcadena + lcadena_Precio + lCadena_Cantidad + (descripcion.Length > 36 ? descripcion.Substring(0, 36) : descripcion);
            port_status = Mi_Enlace.SendCmd(lcadena);

            // A positive descuento adds a separate "p-" command after the item, formatted with the
            // discount digit counts; its result replaces the item's result in port_status.
            if (descuento > 0)
            {
                lCadena_Cantidad = this.DecimalToStringPrint(descuento, pEnteraDescuento,
                    pDecimalDescuento);

                lcadena = "p-";
                lcadena += lCadena_Cantidad;
                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            return port_status;
        }


        public override bool CierreFacturaParcial3085(decimal descuento, decimal recargo, decimal montoDdescuento,
            decimal montoRecargo)
        {
            return this.CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo,
                string.Empty);
        }

        public override bool CierreFacturaParcial(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo) 
        {
            return this.CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo,
                string.Empty);
        }

        public override bool CierreFacturaParcialInterno(decimal descuento, decimal recargo, decimal montoDdescuento,
            decimal montoRecargo, string MensajeFooter)
        {
            string lCadena_Cantidad = string.Empty;
            // When either amount is positive, "3" is sent first and then one net adjustment.
            // Recargo 5 and descuento 2 give "p+" with 3; descuento 10 and recargo 4 give "p-"
            // with 6; equal amounts give "p-" with 0.
            if (descuento > 0 || recargo > 0)
            {
                lcadena = "3";
                port_status = Mi_Enlace.SendCmd(lcadena);

                if (recargo > descuento)
                {
                    lcadena = "p+";
                    recargo = recargo - descuento;
                }
                else
                {
                    lcadena = "p-";
                    recargo = descuento - recargo;
                }
                lCadena_Cantidad = this.DecimalToStringPrint(recargo, pEnteraDescuento,
                    pDecimalDescuento);

                lcadena = lcadena + lCadena_Cantidad;
                port_status = Mi_Enlace.SendCmd(lcadena);
            }
            // MensajeFooter must not be null. Only the exact text "DECRETO3085" adds the two
            // legend lines "i00" and "i01".
            if (MensajeFooter.Equals("DECRETO3085"))
            { 
                this.lcadena = "i00SE APLICARA REBAJA DEL I.V.A."; 
                this.port_status = Mi_Enlace.SendCmd(this.lcadena);
                this.lcadena = "i01SEGUN DECRETO 3.085/G.0.41.239";
                this.port_status = Mi_Enlace.SendCmd(this.lcadena);
            }
            // The result of "w" is not stored, so the returned value comes from the last command
            // sent before it. When no adjustment or footer was sent, that is whatever port_status
            // held from an earlier call.
            lcadena = "w";
            Mi_Enlace.SendCmd(lcadena);

            return port_status;
        }

        /// <summary>
        /// Determina el cierre de cada impresion de factura
        /// </summary>
        /// <param name="tipo">Tipo de Ticket 1 = Fiscal 2 = no Fiscal</param>
        /// <param name="telef">Datos de la factura</param>
        /// <param name="direc"></param>
        /// <param name="vendedor"></param>
        /// <param name="turno"></param>
        /// <param name="num_fac"></param>
        /// <param name="caja"></param>
        /// <param name="sucursal"></param>
        /// <param name="cajero"></param>
        /// <param name="totalItems"></param>
        /// <param name="vuelto"></param>
        /// <returns>Retorna 1 al terminar el cierre de la factura</returns>
        public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal,
            string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<string, decimal> formPago)
        {                       
            string lcadena_Precio = String.Empty;
            int guardaNumero = 0;

            // A null formPago skips all payments and goes straight to the closing commands.
            if (formPago != null)
            {
                // Payment codes are taken from the shared Impresora.dicformasDePago in descending
                // key order. Each code that is present in formPago with a positive amount is sent
                // as "2" + code + amount, so code "01" goes out as "201" followed by the formatted
                // amount. Zero or negative amounts, and codes missing from dicformasDePago, are
                // not sent.
                foreach (var aux in Impresora.dicformasDePago.OrderByDescending(key => key.Key))
                {
                    if (formPago.ContainsKey(aux.Key))
                    {
                        if (formPago[aux.Key] > 0)
                        {
                            lcadena_Precio = this.DecimalToStringPrint(formPago[aux.Key], pEnteraFormPago,
                                pDecimalFormPago);
                            port_status = Mi_Enlace.SendCmd("2" + aux.Key + lcadena_Precio); 
                            // The first rejected payment throws with the printer status text,
                            // leaving later payments and the closing unsent.
                            if (!port_status)
                                throw (new Exception(ObtenerError()));
                        }
                    }
                }
            }
            // The document is closed by subtotal "3", then "101" and "199", in that order. The
            // method returns 1 when the printer accepts the payments and the closing "199", and
            // throws otherwise.
            port_status = Mi_Enlace.SendCmd("3");
            port_status = Mi_Enlace.SendCmd("101");
            port_status = Mi_Enlace.SendCmd("199");
            if (!port_status)
                throw (new Exception(ObtenerError()));
            guardaNumero = 1;

            return guardaNumero;
        }

        public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno, string num_fac,
    string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<string, decimal> formPago, decimal pBaseIGTF)
        {
            string lcadena_Precio = String.Empty;
            int guardaNumero = 0;
            decimal TotalSinIGTF = 0M;
            decimal BaseIGTF = 0M;

            if (formPago != null)
            {
                // Keys are matched by substring, so any key containing "20", "21", "22", "23" or
                // "24" counts, and only positive amounts are added to TotalSinIGTF.
                foreach (var key in formPago.Where(key => key.Key.Contains("20") || key.Key.Contains("21") || 
                    key.Key.Contains("22") || key.Key.Contains("23") || key.Key.Contains("24")))
                {
                    if (key.Value > 0)
                        TotalSinIGTF += key.Value;
                }
                //restando el IGTF al monto de la formapago USD
                BaseIGTF = TotalSinIGTF - pBaseIGTF;
                // Example: formPago {"20": 100, "21": 50} with pBaseIGTF 120 gives TotalSinIGTF
                // 150 and BaseIGTF 30. formPago["20"] drops to 70, and the 30 is later sent as its
                // own "220" payment, so code 20 still totals 100 across two commands. formPago
                // must contain "20" whenever BaseIGTF is positive, or the indexer throws
                // KeyNotFoundException. The change is written into the caller's dictionary.
                if (BaseIGTF > 0)
                    formPago["20"] = formPago["20"] - BaseIGTF;

                // Payments go out as in the other overload, except that code "20" now carries the
                // reduced amount.
                foreach (var aux in Impresora.dicformasDePago.OrderByDescending(key => key.Key))
                {
                    if (formPago.ContainsKey(aux.Key))
                    {
                        if (formPago[aux.Key] > 0)
                        {
                            lcadena_Precio = this.DecimalToStringPrint(formPago[aux.Key], pEnteraFormPago,
                                pDecimalFormPago);
                            port_status = Mi_Enlace.SendCmd("2" + aux.Key + lcadena_Precio);
                            if (!port_status)
                                throw (new Exception(ObtenerError()));
                        }
                    }                    
                }

                //registrando el IGTF
                if (BaseIGTF > 0)
                {
                    // The IGTF base is sent after all other payments, as a second payment under
                    // code "20"; a rejection throws before the closing commands.
                    lcadena_Precio = this.DecimalToStringPrint(BaseIGTF, pEnteraFormPago,
                        pDecimalFormPago);
                    port_status = Mi_Enlace.SendCmd("220" + lcadena_Precio);
                    if (!port_status)
                        throw (new Exception(ObtenerError()));
                }
            }

            // The closing runs even when formPago is null, in the same "3", "101", "199" order,
            // and only the "199" result is checked.
            port_status = Mi_Enlace.SendCmd("3");
            port_status = Mi_Enlace.SendCmd("101");
            port_status = Mi_Enlace.SendCmd("199");
            if (!port_status)
                throw (new Exception(ObtenerError()));
            guardaNumero = 1;

            return guardaNumero;
        }

        /// <summary>
        /// Determina el cierre de cada impresion de nota de credito
        /// </summary>
        /// <param name="tipo">Tipo de Ticket 1 = Fiscal 2 = no Fiscal</param>
        /// <param name="telef">Datos de la Nota de Credito</param>
        /// <param name="direc"></param>
        /// <param name="vendedor"></param>
        /// <param name="turno"></param>
        /// <param name="num_fac"></param>
        /// <param name="caja"></param>
        /// <param name="sucursal"></param>
        /// <param name="cajero"></param>
        /// <param name="totalItems"></param>
        /// <param name="vuelto"></param>
        /// <returns>Retorna true al terminar el cierre de la nota de credito</returns>
        public override bool CierreDevolucion(int tipo, string telef, string direc, string vendedor, string turno, string num_fac,
            string caja, string sucursal, string cajero, string totalItems, string vuelto)
        {

            // Credit notes close with the same "3", "101", "199" sequence as invoices. The method
            // returns true when the printer accepts the closing "199", and throws otherwise.
            lcadena = "3";
            port_status = Mi_Enlace.SendCmd(lcadena);
            lcadena = "101";
            port_status = Mi_Enlace.SendCmd(lcadena);
            port_status = Mi_Enlace.SendCmd("199");
            if (!port_status)
                throw (new Exception(ObtenerError()));
            return true;
        }

        /// <summary>
        /// Credit-note close that first sends the IGTF base, if positive, as a "220" payment, and
        /// then closes with "3", "101" and "199". It returns true when the printer accepts the
        /// payment and the closing "199", and throws otherwise.
        /// </summary>
        public override bool CierreDevolucion(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, 
            string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal biIGTF)
        {
            string lcadena_Precio = String.Empty;
            if (biIGTF > 0)
            {
                lcadena_Precio = this.DecimalToStringPrint(biIGTF, pEnteraFormPago,
                    pDecimalFormPago);
                port_status = Mi_Enlace.SendCmd("220" + lcadena_Precio);
                if (!port_status)
                    throw (new Exception(ObtenerError()));
            }

            port_status = Mi_Enlace.SendCmd("3");
            port_status = Mi_Enlace.SendCmd("101");
            port_status = Mi_Enlace.SendCmd("199");
            if (!port_status)
                throw (new Exception(ObtenerError()));
            return true;
        }

        public string quita(string cadena)
        {
            return string.Empty;
        }

        /// <summary>
        /// Este Metodo envia el comando de consulta del ID de la Impresora
        /// </summary>
        /// <returns>Retorna el resultado del envio del comando</returns>
        public override string Modelo2()
        {
            // Sends a fixed command and returns its send result as the text "True" or "False", not
            // a value read back from the printer.
            lcadena = "201000000003000";
            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status.ToString();
        }

        /// <summary>
        /// Determina el encabezado de cada impresion de Nota de Credito
        /// </summary>
        /// <param name="Ndevol"></param>
        /// <param name="Nfact_profit"></param>
        /// <param name="fechafact"></param>
        /// <param name="serial"></param>
        /// <returns></returns>
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact,
            string serial, string Ndevol)
        {
            // Reopens the link like EncabezadoFactura, but there is no try/catch and no final
            // check here. Exceptions reach the caller unchanged, and a failed send shows only as a
            // false return value.
            Mi_Enlace.CloseFpCtrl();
            Mi_Enlace.OpenFpCtrl(PuertoImpresora);
            if (!direccion.ToLower().Contains("<custom>"))
            {
                string Cliente1 = string.Empty;
                string Cliente2 = string.Empty;
                // The client is split by the same rule as in EncabezadoFactura: a name over 40
                // characters becomes 39 characters plus the trimmed rest.
                cliente = cliente.Trim();
                if (cliente.Length <= 40)
                    Cliente1 = cliente.Trim().Substring(0, cliente.Length);
                else
                {
                    Cliente1 = cliente.Trim().Substring(0, 39);
                    Cliente2 = cliente.Trim().Substring(39, cliente.Length - Cliente1.Length).Trim();
                }
                lcadena = "iS*" + Cliente1;
                port_status = Mi_Enlace.SendCmd(lcadena);
                lcadena = "i01" + Cliente2;
                port_status = Mi_Enlace.SendCmd(lcadena);
                lcadena = "i02C.I./R.I.F. : " + rif;
                port_status = Mi_Enlace.SendCmd(lcadena);
                // The address is cut to 34 characters, so the text after "i03" is at most 40
                // characters: "Dirc: " plus 34.
                if (direccion.Length>34)
                    lcadena = "i03Dirc: " + direccion.Substring(0,34);
                else
                    lcadena = "i03Dirc: " + direccion;
                port_status = Mi_Enlace.SendCmd(lcadena);
                lcadena = "i04Tlf: " + telefono;
                port_status = Mi_Enlace.SendCmd(lcadena);
                // Ndevol, serial and Nfact_profit are trimmed. The rif is sent twice, once on the
                // "i02" line and once as "iR*".
                lcadena = "i05Dev: " + Ndevol.Trim();
                port_status = Mi_Enlace.SendCmd(lcadena);
                lcadena = "iR*" + rif;
                port_status = Mi_Enlace.SendCmd(lcadena);
                lcadena = "iI*" + serial.Trim();
                port_status = Mi_Enlace.SendCmd(lcadena);
                lcadena = "iF*" + Nfact_profit.Trim();
                port_status = Mi_Enlace.SendCmd(lcadena);
                // fechafact needs at least 10 characters, or Substring throws. A 16-character
                // value "AAAAAAAAAABBBBBB" goes out as "iD*AAAAAAAAAA BBBBBB", with a space
                // inserted after the tenth character.
                lcadena = "iD*" + fechafact.Substring(0, 10) + " " + fechafact.Substring(10, fechafact.Length - 10);
                port_status = Mi_Enlace.SendCmd(lcadena);
            }
            else
            {
                XDocument xmlFactura = XDocument.Parse(direccion);
                int linea = 1;
                // lineaNDev counts only the lines that are neither client nor RIF. For example,
                // five "linea" elements become "iS*", "i01", "iR*", "i02" and "i03", in that
                // order.
                int lineaNDev = 1;
                IEnumerable<XElement> lineasFactura = xmlFactura.Element("custom").Descendants("I100").Descendants("linea");
                if (lineasFactura.Count() == 0)
                    lineasFactura = xmlFactura.Element("custom").Descendants("I101").Descendants("linea");

                // In the XML branch the first "linea" element goes out as the client ("iS*"), the
                // third as the RIF ("iR*"), and the others as "i" plus a two digit count of their
                // own, from "i01".
                foreach (var unalinea in lineasFactura)
                {
                    if (linea == 1)
                        lcadena = "iS*" + unalinea.Value;
                    else
                        if (linea == 3) lcadena = "iR*" + unalinea.Value;
                        else
                        {
                            lcadena = "i" + lineaNDev.ToString("0#") + unalinea.Value;
                            lineaNDev++;
                        }

                    port_status = Mi_Enlace.SendCmd(lcadena);
                    linea++;
                }
            }

            // Returns the last send's result and does not throw when it is false.
            return port_status;
        }

        /// <summary>
        /// Determina el encabezado de cada impresion de Nota de Credito
        /// </summary>
        /// <returns>Retorna true</returns>
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact,
            string serial, string Ndevol, string tipo, string ncf, string ncf_afec, string exonerado, string Nfac_afec)
        {
            // Accepts the extended signature and returns true without sending anything.
            return true;
        }

        public override bool RenglonesDevolucion(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento,
                     Dictionary<string, string> ComandoAux)
        {

            string lcadena_Precio = string.Empty;
            string lCadena_Cantidad = string.Empty;
            decimal tasaAux;
            int iimpuesto = 2;

            // With a non-empty ComandoAux, its "TASA" entry is the whole prefix, or "d0" when that
            // entry is missing.
            if (ComandoAux.Count > 0)
            {
                if (ComandoAux.ContainsKey("TASA"))
                    lcadena = ComandoAux["TASA"].ToString();
                else
                    lcadena = "d0";

                if (ComandoAux.ContainsKey("FLAG1"))
                    iimpuesto = Convert.ToInt32(ComandoAux["FLAG1"].ToString());
            }
            else if (decimal.TryParse(tasa, out tasaAux))
            {
                // A numeric tasa picks the prefix by value: 12 or 16 give "d1", 8 gives "d2", 22
                // gives "d3", and any other number, such as 0, gives "d0". decimal.TryParse reads
                // the text with the current culture.
                if (tasaAux == 12 || tasaAux == 16)
                    lcadena = "d1";
                else if (tasaAux == 8)
                    lcadena = "d2";
                else if (tasaAux == 22)
                    lcadena = "d3";
                else
                    lcadena = "d0";
            }
            else if (tasa.Trim() == "d1" || tasa.Trim() == "d2" || tasa.Trim() == "d3")
            {
                // Non-numeric text passes through only as "d1", "d2" or "d3"; any other text, the
                // empty string included, falls to "d0".
                lcadena = tasa.Trim();
            }
            else
            {
                lcadena = "d0";
            }
            // Price, quantity and a 36-character description are appended in the same way as in
            // RenglonesFactura.
            lcadena_Precio = this.DecimalToStringPrint(precio, pEnteraMonto, pDecimalMonto);
            lCadena_Cantidad = this.DecimalToStringPrint(cantidad, pEnteraCantidad, pDecimalCantidad);

            descripcion = descripcion.Trim().PadRight(37, ' ');
            lcadena = lcadena + lcadena_Precio + lCadena_Cantidad + (descripcion.Length > 36 ? descripcion.Substring(0, 36) : descripcion);
            port_status = Mi_Enlace.SendCmd(lcadena);


            // As with sales, a positive descuento goes out as a separate "p-" command after the
            // item.
            if (descuento > 0)
            {
                lcadena = "p-";
                lCadena_Cantidad = this.DecimalToStringPrint(descuento, pEnteraDescuento, pDecimalDescuento);
                lcadena += lCadena_Cantidad;
                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            return port_status;
        }

        /// <summary>
        /// Determina los rengloes que componen el cuerpo de una devolucion de cada Item Devuelto
        /// </summary>
        /// <param name="tasa"></param>
        /// <param name="cantidad"></param>
        /// <param name="precio"></param>
        /// <param name="descripcion"></param>
        /// <param name="codigo"></param>
        /// /// <param name="descuento"></param>
        /// <returns></returns>
        public override bool DevuelveRenglon(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento)
        {
            string lcadena_Precio = string.Empty;
            string lCadena_Cantidad = string.Empty;

            lcadena = string.Empty;
            // Convert.ToDecimal throws for text that is not a number in the current culture, so
            // tasa must be numeric here, unlike in RenglonesDevolucion, which also accepts "d1" to
            // "d3".
            decimal tasaAux = Convert.ToDecimal(tasa);
            // The prefix is one character: "¡" for 12 or 16, "¢" for 8, "£" for 22, and otherwise
            // the character whose code is hex A0.
            if (tasaAux == 12 || tasaAux == 16)
                lcadena = "¡";
            else if (tasaAux == 8)
                lcadena = "¢";
            else if (tasaAux == 22)
                lcadena = "£";
            else
                lcadena = lcadena + (char)Convert.ToInt32("A0", 16);

            lcadena_Precio = this.DecimalToStringPrint(precio, pEnteraMonto, pDecimalMonto);
            lCadena_Cantidad = this.DecimalToStringPrint(cantidad, pEnteraCantidad,
                pDecimalCantidad);

            descripcion = descripcion.Trim().PadRight(37, ' ');
            lcadena = lcadena + lcadena_Precio + lCadena_Cantidad + (descripcion.Length > 36 ? descripcion.Substring(0, 36) : descripcion);
            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status;
        }

        public override bool LimpiaBuffer()
        {
            // Sends the single command "e" and returns its result.
            this.lcadena = "e";
            this.port_status = Mi_Enlace.SendCmd(this.lcadena);
            return port_status;
        }

        /// <summary>
        /// Determina la anulacion de una factura
        /// </summary>
        /// <returns></returns>
        public override bool AnularFactura()
        {
            // Sends the single command "7" and returns its result.
            lcadena = "7";
            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status;
        }

        /// <summary>
        /// Determina si la impresora permite los descuento por renglon
        /// </summary>
        /// <returns>Retorna true</returns>
        public override bool PermiteDescRenglon()
        {
            return true;
        }

        /// <summary>
        /// Determina si la impresora Permite el Descuento General
        /// </summary>
        /// <returns>Retorna true</returns>
        public override bool PermiteDescGlobal()
        {
            return true;
        }
        /// <summary>
        /// Determina si la impresora permite la  devolucion de items en parcial
        /// </summary>
        /// <returns>Retorna False</returns>
        public override bool CapacidadDevuelveRparcial()
        {
            return false;
        }

        /// <summary>
        /// Abre un Ticket de documento No Fiscal
        /// </summary>
        /// <returns>Retorna el resultado del envio del comando</returns>
        public override bool AbreDocumentoNOFiscal()
        {
            // Uses the same "800" prefix as RenglonDocumentoNOFiscal, followed by fixed text.
            lcadena = "800Documento No Fiscal";
            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status;
        }

        /// <summary>
        /// Agrega un renglon a un ticket de Documento No Fiscal
        /// </summary>
        /// <param name="linea">El String que se desea imprimir en el renglo del Ticket</param>
        /// <returns>Retorna el resultado del envio del comando</returns>
        public override bool RenglonDocumentoNOFiscal(string linea)
        {
            lcadena = "800" + linea;
            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status;
        }

        /// <summary>
        /// Cierra un Ticket de Documento No Fiscal
        /// </summary>
        /// <param name="linea">El String que se desea imprimir en el renglo del Ticket</param>
        /// <returns>Retorna el resultado del envio del comando</returns>
        public override bool CierreDocumentoNOFiscal(string linea)
        {
            // The closing text travels on the "810" command itself, so this method takes a line of
            // text like the line method does.
            lcadena = "810" + linea;
            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status;
        }

        public override string UltimoZ()
        {
            // Each of these readers fetches a new S1 snapshot, stores it in the shared static
            // EstatusS1, and returns one of its fields as text.
            EstatusS1 = Mi_Enlace.GetS1PrinterData();
            return EstatusS1.AuditReportsCounter.ToString();
        }

        public override string UltimaFactura()
        {
            EstatusS1 = Mi_Enlace.GetS1PrinterData();
            return EstatusS1.LastInvoiceNumber.ToString();
        }

        public override string UltimaNC()
        {
            EstatusS1 = Mi_Enlace.GetS1PrinterData();
            return EstatusS1.LastCreditNoteNumber.ToString();
        }

        /// <summary>
        /// Este método trae el Serial de la Impresora Fiscal
        /// </summary>
        /// <returns>Retorna el serial de la impresora Fiscal</returns>
        public override string SerialImpre()
        {
            EstatusS1 = Mi_Enlace.GetS1PrinterData();
            return EstatusS1.RegisteredMachineNumber;
        }

        /// <summary>
        /// Este Metodo es para comprobar si existe una conexion con la impresora Fiscal
        /// </summary>
        /// <returns>Retorna true si hay conexion y false si no la hay</returns>
        public override bool ProbarConexion()
        {
            try
            {
                // Reopens the link on this instance's port before calling CheckFPrinter. Only
                // ArgumentNullException and ObjectDisposedException become false; any other
                // exception reaches the caller.
                Mi_Enlace.CloseFpCtrl();
                Mi_Enlace.OpenFpCtrl(PuertoImpresora);

                return Mi_Enlace.CheckFPrinter();
            }
            catch (ArgumentNullException)
            {
                return false;
            }
            catch (ObjectDisposedException)
            {
                return false;
            }
        }

        public string FuncionLeft(string sCadena, int iLongitud)
        {
            string imp = string.Empty;
            // Returns the first iLongitud characters, or an empty string when iLongitud exceeds
            // the length. ("ABCDEF", 3) gives "ABC" and ("AB", 5) gives "". A count of zero or
            // less also gives "", because the loop never runs.
            if (iLongitud > sCadena.Length)
                return string.Empty;

            for (int i = 0; i < iLongitud; i++)
                imp += sCadena[i].ToString();

            return imp;
        }

        /// <summary>
        /// Permite recargos globales
        /// </summary>
        /// <returns>Retorna true</returns>
        public override bool PermiteRecargoGlobal()
        {
            return true;
        }

        /// <summary>
        /// Metodo qu se utilizar para abrir la gaveta del dinero
        /// </summary>
        /// <returns></returns>
        public override bool AbrirGaveta()
        {
            return true;
        }

        /// <summary>
        /// Determina los renglones del comentario de la factura
        /// </summary>
        /// <param name="linea">Texto de comentario</param>
        /// <returns></returns>
        public override bool RenglonesComentario(string linea)
        {
            // The result of the "@" command is kept in port_status, but true is returned whatever
            // the printer answered.
            port_status = Mi_Enlace.SendCmd("@" + linea);
            return true;
        }

        /// <summary>
        /// Informa si la impresora Fiscal maneja comentarios en Facturas
        /// </summary>
        /// <returns>Retorna true y se puede utilizar el SendComentario</returns>
        public override bool ManejaComentario()
        {
            return true;
        }

        /// <summary>
        /// Informa si la impresora Fiscal maneja comentarios al final de Facturas
        /// </summary>
        /// <returns>Retorna false</returns>
        public override bool ManejaComentarioFinal()
        {
            return false;
        }

        public override void imprimeComentarioFinal(string comentario, string vendedor, string turno, string num_fac, string caja, string sucursal, string supervisor, string items)
        {
            // ManejaComentarioFinal reports false for this printer, and this method throws
            // NotImplementedException.
            throw new NotImplementedException("imprimeComentarioFinal");
        }

        public override string[] MensajeError()
        {
            throw new NotImplementedException("MensajeError");
        }

        public override bool CierreDevolucionParcial(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo)
        {
            string lCadena_Cantidad = string.Empty;
            // Uses the same netting as CierreFacturaParcialInterno ("3", then one "p+" or "p-"
            // line), but sends no footer and no "w". With both amounts at zero nothing is sent,
            // and the previous port_status is returned.
            if (descuento > 0 || recargo > 0)
            {

                lcadena = "3";
                port_status = Mi_Enlace.SendCmd(lcadena);
                if (recargo > descuento)
                {
                    lcadena = "p+";
                    recargo = recargo - descuento;
                }
                else
                {
                    lcadena = "p-";
                    recargo = descuento - recargo;
                }
                lCadena_Cantidad = this.DecimalToStringPrint(recargo, pEnteraDescuento, pDecimalDescuento);
                lcadena = lcadena + lCadena_Cantidad;
                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            return port_status;
        }

        /// <summary>
        /// Valida el error cuando hay un estatus de error en la impresora
        /// </summary>
        /// <returns></returns>
        private string ObtenerError()
        {
            // Texts for the two-character status code.
            Dictionary<string, string> dicci = new Dictionary<string, string>
            {
                {"00", "Status Desconocido"},
                {"01", "En Modo Prueba y en Espera"},
                {"02", "En Modo Prueba y Emisión de Documentos Fiscales"},
                {"03", "En Modo Prueba y Emisión de Documentos No Fiscales"},
                {"04", "En Modo Fiscal y en Espera"},
                {"05", "En Modo Fiscal y Emisión de Documentos Fiscales"},
                {"06", "En Modo Fiscal y Emisión de Documentos No Fiscales"},
                {"07",
                    "En Modo Fiscal y Cercana Carga Completa De La Memoria Fiscal Y en Espera"},
                {"08",
                    "En Modo Fiscal y Cercana Carga Completa De La Memoria Fiscal Y en Emisión de Documentos Fiscales"},
                {"09",
                    "En Modo Fiscal y Cercana Carga Completa De La Memoria Fiscal Y en Emisión de Documentos No Fiscales"},
                {"10", "En Modo Fiscal y Carga Completa De La Memoria Fiscal Y en Espera"},
                {"11", "En Modo Fiscal y Carga Completa De La Memoria Fiscal Y en Emisión de Documentos Fiscales"},
                {"12",
                    "En Modo Fiscal y Carga Completa De La Memoria Fiscal Y en Emisión de Documentos No Fiscales"},
            };
            // Texts for the error code.
            Dictionary<string, string> dicciError = new Dictionary<string, string>
            {
                {"00", "No hay Error"},
                {"01", "Fin en la Entrega de papel"},
                {"02", "Error de índole Mecánico en la entrega de Papel"},
                {"03", "Fin en la Entrega de papel y Error Mecánico"},
                {"80", "Comando Invalido / Valor Invalido"},
                {"84", "Tasa Invalida"},
                {"88", "No hay Asignadas Directivas"},
                {"92", "Comando Invalido"},
                {"96", "Error Fiscal"},
                {"100", "Error de la Memoria Fiscal"},
                {"108", "Memoria Fiscal llena"},
                {"112", "Buffer Completo (Debe enviar el Comando de Reinicio)"},
                {"128", "Error en la Comunicación"},
                {"137", "No Hay Respuesta"},
                {"144", "Error LRC"},
                {"145", "Error Interno API"},
                {"153", "Error en la Apertura del Archivo"}
            };
            // ReadFpStatus refreshes Status_Error, which after trimming must hold at least 7
            // characters: the status is characters 0 and 1, and the error is characters 2 to 6,
            // trimmed. A status of "05" with an error field that trims to "80" gives "Estado: 05.
            // En Modo Fiscal y Emisión de Documentos Fiscales.  Error: 80.   Comando Invalido /
            // Valor Invalido".
            Mi_Enlace.ReadFpStatus();

            string errorAux = (Mi_Enlace.Status_Error.Trim());
            string estatus = (errorAux.Substring(0, 2));
            string error = (errorAux.Substring(2, 5).Trim());

            string descripEstatus = string.Empty;
            // An unknown code leaves its description null, which concatenates as empty text, so
            // the message still shows the raw codes.
            dicci.TryGetValue(estatus, out descripEstatus);
            string descripError = string.Empty;
            dicciError.TryGetValue(error, out descripError);
            return "Estado: " + estatus + ".  " + descripEstatus + ".  Error: " + error + ".   " + descripError;
        }

        public override bool ErrorEstatus()
        {
            // The same error texts as ObtenerError but without "00", so a no-error code does not
            // throw.
            Dictionary<string, string> dicciError = new Dictionary<string, string>
            {
                {"01", "Fin en la Entrega de papel"},
                {"02", "Error de índole Mecánico en la entrega de Papel"},
                {"03", "Fin en la Entrega de papel y Error Mecánico"},
                {"80", "Comando Invalido / Valor Invalido"},
                {"84", "Tasa Invalida"},
                {"88", "No hay Asignadas Directivas"},
                {"92", "Comando Invalido"},
                {"96", "Error Fiscal"},
                {"100", "Error de la Memoria Fiscal"},
                {"108", "Memoria Fiscal llena"},
                {"112", "Buffer Completo (Debe enviar el Comando de Reinicio)"},
                {"128", "Error en la Comunicación"},
                {"137", "No Hay Respuesta"},
                {"144", "Error LRC"},
                {"145", "Error Interno API"},
                {"153", "Error en la Apertura del Archivo"}
            };

            Mi_Enlace.ReadFpStatus();
            // Here the error code is the third piece of Status_Error split on single spaces,
            // unlike the fixed positions ObtenerError uses; fewer than three pieces throw
            // IndexOutOfRangeException. A code found in the table throws ErrorStatusException with
            // its text; any other code lets the method return true.
            if (dicciError.Keys.Count(a => a == Mi_Enlace.Status_Error.Split(' ')[2]) > 0)
            {
                throw new ErrorStatusException(dicciError[Mi_Enlace.Status_Error.Split(' ')[2]]);

            }
            return true;
        }

        public override short TipoComentarioRenglon()
        {
            return 1;
        }

        /// <summary>
        /// Reimprime una copia de la factura indicada
        /// </summary>
        /// <param name="sNumeroFiscal">Numero de la factura al que se le requiere la copia</param>
        /// <returns>Retorna el resultado del envio del comando</returns>
        public override bool ReimprimirFactura(string sNumeroFiscal)
        {
            // Characters 1 to 7 of the number are taken and repeated twice, so "A0001234" sends
            // "RF00012340001234". The number must have at least 8 characters, or Substring throws.
            sNumeroFiscal = sNumeroFiscal.Substring(1, 7);
            lcadena = "RF" + sNumeroFiscal + sNumeroFiscal;
            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status;
        }

        /// <summary>
        /// Reimprime una copia de la nota de crédito indicada
        /// </summary>
        /// <param name="sNumeroFiscal">Numero de la nota de crédito al que se le requiere la copia</param>
        /// <returns>Retorna el resultado del envio del comando</returns>
        public override bool ReimprimirNotaDeCredito(string sNumeroFiscal)
        {
            // Same rule as ReimprimirFactura with "RC": "A0001234" sends "RC00012340001234".
            sNumeroFiscal = sNumeroFiscal.Substring(1, 7);
            lcadena = "RC" + sNumeroFiscal + sNumeroFiscal;
            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status;
        }

        public override bool ReimprimeFactura()
        {
            return true;
        }

        public override bool ReimprimeNotaDeCredito()
        {
            return true;
        }


        /// <summary>
        /// Este Metodo determina si se puede aplicar el descuento por renglon del 100%
        /// </summary>
        /// <returns>True si se puede aplicar descuento de 100% por Renglon</returns>
        public override bool Permite100x100DescRenglon()
        {
            return true;
        }

        public override int DecimalesCantidad()
        {
            // Matches the pDecimalCantidad of 3 that cargarConfiguracionImpresora sets by default.
            return 3;
        }

        public override string TotalFactEnCurso()
        {
            return "";
        }

        public override string ModoImpre()
        {
            throw new NotImplementedException();
        }

        public override string validarTasas(Dictionary<string, decimal> pTasasImpuestos)
        {
            // The printer's rates are read from a new S3 snapshot, and both sides are formatted
            // with DecimalToStringPrint(value, 2, 2), so the comparison is between formatted
            // texts, not between decimals.
            EstatusS3 = Mi_Enlace.GetS3PrinterData();

            string tasaG = DecimalToStringPrint(Convert.ToDecimal(EstatusS3.Tax1), 2, 2);
            string tasaRed = DecimalToStringPrint(Convert.ToDecimal(EstatusS3.Tax2), 2, 2);
            string tasaAdic = DecimalToStringPrint(Convert.ToDecimal(EstatusS3.Tax3), 2, 2);
            string tasaIGTF = DecimalToStringPrint(Convert.ToDecimal(EstatusS3.TaxIGTF), 2, 2);
            string valor = string.Empty;
            TasasImpuestosVenta = new Dictionary<decimal, string>();
            // Keys "G", "R" and "A" must match Tax1, Tax2 and Tax3, and each then records its
            // prefix; "II" is only compared with TaxIGTF; other keys are ignored. The first
            // mismatch returns its message at once, leaving TasasImpuestosVenta with only the
            // rates checked so far.
            foreach (KeyValuePair<string, decimal> tasas in pTasasImpuestos)
            {
                string tasaSistema = DecimalToStringPrint(tasas.Value, 2, 2);
                if (tasas.Key.Equals("G"))
                {
                    if (!tasaSistema.Equals(tasaG))
                        return valor = "La tasa General de la impresora no coincide con el valor configurado en el sistema.";
                    else
                        TasasImpuestosVenta.Add(tasas.Value, "!");
                }
                else if (tasas.Key.Equals("R"))
                {
                    if (!tasaSistema.Equals(tasaRed))
                        return valor = "La tasa Reducida de la impresora no coincide con el valor configurado en el sistema.";
                    else
                        TasasImpuestosVenta.Add(tasas.Value, "\"");
                }
                else if (tasas.Key.Equals("A"))
                {
                    if (!tasaSistema.Equals(tasaAdic))
                        return valor = "La tasa Adicional para bienes de consumo de la impresora no coincide con el valor configurado en el sistema.";
                    else
                        TasasImpuestosVenta.Add(tasas.Value, "#");
                }
                else if (tasas.Key.Equals("II"))
                {
                    if (!tasaSistema.Equals(tasaIGTF))
                        return valor = "IGTF para pago en moneda internacional de la impresora no coincide con el valor configurado en el sistema.";
                }
            }
            // The exempt rate 0.00 maps to " ". Add rejects duplicate keys, so two checked rates
            // with the same value, or a checked rate of 0, throw ArgumentException instead of
            // returning a message.
            TasasImpuestosVenta.Add(0.00M, " ");
            //validacion del tipo de Tasa Incluida/Excluida, solo se permite Tasas Excluidas. 
            if (!EstatusS3.TypeTax1.ToString().Equals("2"))
                return valor = "La impresora tiene configurado en el impuesto 1 el tipo de tasa incluido , lo cual no es compatible con la configuración del sistema. Por favor configure el tipo de tasa como Excluido";
            if (!EstatusS3.TypeTax2.ToString().Equals("2"))
                return valor = "La impresora tiene configurado en el impuesto 2 el tipo de tasa incluido , lo cual no es compatible con la configuración del sistema. Por favor configure el tipo de tasa como Excluido";
            if (!EstatusS3.TypeTax3.ToString().Equals("2"))
                return valor = "La impresora tiene configurado en el impuesto 3 el tipo de tasa incluido , lo cual no es compatible con la configuración del sistema. Por favor configure el tipo de tasa como Excluido";
            if (!EstatusS3.TypeTaxIGTF.ToString().Equals("2"))
                return valor = "La impresora tiene configurado en el impuesto 4 el tipo de tasa incluido , lo cual no es compatible con la configuración del sistema. Por favor configure el tipo de tasa como Excluido";
            // An empty string means every check passed; any other value is the message for the
            // first failure.
            return valor;
        }


        public override void cargarConfiguracionImpresora()
        {
            pEnteraMonto = 8;
            pDecimalMonto = 2;
            pEnteraCantidad = 5;
            pDecimalCantidad = 3;
            pEnteraDescuento = 2;
            pDecimalDescuento = 2;
            pEnteraFormPago = 10;
            pDecimalFormPago = 2;

            // System flag 21 from a fresh S3 snapshot overrides the defaults above. Value 2, for
            // example, makes prices use 6 and 4, and value 30 widens prices, quantities and
            // payments to 14/2, 14/3 and 15/2. Any value without a case keeps the defaults, and
            // the discount counts stay at 2 and 2 in every case.
            EstatusS3 = Mi_Enlace.GetS3PrinterData();
            switch (EstatusS3.AllSystemFlags[21])
            {
                case 1:
                    pEnteraMonto = 7;
                    pDecimalMonto = 3;
                    break;
                case 2:
                    pEnteraMonto = 6;
                    pDecimalMonto = 4;
                    break;
                case 11:
                    pEnteraMonto = 11;
                    pDecimalMonto = 1;
                    break;
                case 12:
                    pEnteraMonto = 12;
                    pDecimalMonto = 0;
                    break;
                case 30:
                    pEnteraMonto = 14;
                    pDecimalMonto = 2;
                    pEnteraCantidad = 14;
                    pDecimalCantidad = 3;
                    pEnteraFormPago = 15;
                    pDecimalFormPago = 2;
                    break;
                default:
                    break;
            }

        }

        public override bool manejaIGTF()
        {
            return true;
        }
        #endregion
    }
}
