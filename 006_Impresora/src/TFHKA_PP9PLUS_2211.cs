/*
 * Drives a fiscal printer through one shared static TfhkaNet link, turning sales and returns into
 * text commands: a header, one command per item, an optional net discount or surcharge, payments,
 * and a closing sequence. Each document method builds a command in lcadena and sends it with
 * SendCmd, keeping the answer in port_status. Several methods check only the last answer and then
 * throw with the text that ObtenerError builds. cargarConfiguracionImpresora must run before any
 * item or payment is sent, because it sets the static digit counts that are passed to
 * DecimalToStringPrint. validarTasas compares the configured tax rates with the printer's rates
 * and records the marker characters that the sale items use. The status queries upload printer
 * data to nombre.txt and return one line picked by its position.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using System;
using System.Xml.Linq;
using System.Linq;
using System.IO;

namespace Impresora
{
    /// <summary>
    /// Every instance shares the static link, the status snapshots and the digit counts. Two
    /// instances therefore talk through the same link, and the last constructor call replaces it.
    /// </summary>
    public class TFHKA_PP9PLUS_2211 : Impresora
    {
        /// <summary>
        /// Port name used each time a header method or ProbarConexion closes and reopens the link.
        /// </summary>
        private string puertoImpresora;
        private bool Respuesta;
        /// <summary>
        /// Holds the command string being built. Each method overwrites it before sending, so
        /// between calls it only shows the last command.
        /// </summary>
        public string lcadena;
        public string lcadena2;
        public string lcadena3;
        /// <summary>
        /// Answer of the latest send. Later sends overwrite it, so a check made after several sends
        /// sees only the last one.
        /// </summary>
        public bool port_status;
        /// <summary>
        /// Rebuilt by validarTasas on each call, mapping a configured rate value to the marker
        /// character for that rate.
        /// </summary>
        private Dictionary<decimal, string> TasasImpuestosVenta;
        private Dictionary<decimal, string> TasasImpuestosDevoluciones;

        /// <summary>
        /// Integer and decimal digit counts for amounts, quantities, discounts and payments. Being
        /// static ints, they stay at zero until cargarConfiguracionImpresora sets them for every
        /// instance.
        /// </summary>
        public static int pEnteraMonto;
        public static int pDecimalMonto;
        public static int pEnteraCantidad;
        public static int pDecimalCantidad;
        public static int pEnteraDescuento;
        public static int pDecimalDescuento;
        public static int pEnteraFormPago;
        public static int pDecimalFormPago;


        /// <summary>
        /// One link for the whole process. Each constructor closes any earlier link before it
        /// creates its own.
        /// </summary>
        public static TfhkaNet.IF.VE.Tfhka Mi_Enlace;
        /// <summary>
        /// Status snapshots kept static. S2 is read while closing documents, and S3 is read during
        /// the rate checks and configuration.
        /// </summary>
        public static TfhkaNet.IF.VE.S1PrinterData EstatusS1;
        public static TfhkaNet.IF.VE.S2PrinterData EstatusS2;
        public static TfhkaNet.IF.VE.S3PrinterData EstatusS3;

        /// <summary>
        /// Falls back to the port name COM1 when none is given.
        /// </summary>
        public TFHKA_PP9PLUS_2211()
            : this("COM1")
        {

        }

        public TFHKA_PP9PLUS_2211(string puerto)
        {
            PuertoImpresora = puerto;
            // The earlier link is closed before it is replaced. The new link is also closed before
            // it is opened, the same close-then-open order the header methods use. The open result
            // goes to Respuesta.
            if (Mi_Enlace != null)
                Mi_Enlace.CloseFpCtrl();
            Mi_Enlace = new TfhkaNet.IF.VE.Tfhka();
            Mi_Enlace.CloseFpCtrl();
            Respuesta = Mi_Enlace.OpenFpCtrl(puerto);
        }

        public override short LargoComentReng
        {
            // Fixed length of 40 characters reported for comment lines.
            get { return 40; }
        }

        public string PuertoImpresora
        {
            get { return puertoImpresora; }
            set { puertoImpresora = value; }
        }

        public override string Modelo() { return "PP9 PLUS "; }

        /// <summary>
        /// Starts an invoice header. It first closes and reopens the link on PuertoImpresora, then
        /// sends either fixed client slots or the lines of a custom XML block.
        /// </summary>
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit)
        {
            try
            {
                Mi_Enlace.CloseFpCtrl();
                Mi_Enlace.OpenFpCtrl(PuertoImpresora);
                // AbrirGaveta in this class only returns true, so no command is sent at this
                // point.
                AbrirGaveta();

                // The custom check lowercases direccion, so any casing of <custom> selects the XML
                // path. XDocument.Element then looks for the element named custom by its exact
                // lowercase name.
                if (!direccion.ToLower().Contains("<custom>"))
                {
                    // The default path fills slots i01, i02, i03, i05 and i06 with fixed labels
                    // followed by the values passed in.
                    lcadena = "i01Cliente: " + cliente;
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
                    XDocument encabezado = XDocument.Parse(direccion);
                    int numLineaI = 1;
                    
                    // Lines are taken from linea elements under I100. When I100 yields none, I101
                    // is used instead. If neither has any, no line is sent.
                    IEnumerable<XElement> Lineas = encabezado.Element("custom").Descendants("I100").Descendants("linea");
                    if (Lineas.Count() == 0)
                        Lineas = encabezado.Element("custom").Descendants("I101").Descendants("linea");

                    foreach (var item in Lineas)
                    {
                        // The 0# format pads to two digits. The first line goes out as i01 and the
                        // tenth as i10, so a block of three lines sends i01, i02 and i03.
                        lcadena = "i" + numLineaI.ToString("0#") + item.Value; //Linea de encabezado cliente

                        port_status = Mi_Enlace.SendCmd(lcadena);

                        numLineaI++;
                    }
                }
            }
            catch (Exception)
            {
                // Any failure, whether while sending or while parsing the XML, is rethrown with
                // the printer status text from ObtenerError in place of the original exception's
                // message.
                throw new Exception(ObtenerError());
            }


            // Only the answer to the last command sent decides success. If the custom block sent
            // no lines, port_status still holds whatever an earlier call left in it.
            if (!port_status)
                throw new Exception(ObtenerError());

            return port_status;
        }

        /// <summary>
        /// This overload sends nothing and always reports success.
        /// </summary>
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string tipo, string ncf, string exonerado)
        {
            return true;
        }

        /// <summary>
        /// Imprime el reporte Z en la impresora fiscal.
        /// </summary>
        /// <returns>Retorna el estatus de la impresora luego de ejecutar la acción.</returns>
        public override bool ReporteZ()
        {
            try
            {
                port_status = Mi_Enlace.SendCmd("I0Z");

                // Blocks the calling thread for three seconds after I0Z, whatever the answer was,
                // and then returns that answer. Exceptions are rethrown carrying only their
                // message.
                System.Threading.Thread.Sleep(3000);

                return port_status;
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message);
            }
        }

        /// <summary>
        /// Returns the link's answer directly and does not update port_status.
        /// </summary>
        public override bool ReporteX() { return Mi_Enlace.SendCmd("I0X"); }

        /// <summary>
        /// Sends one sale item as a tax marker, then the price, the quantity and a 36-character
        /// description. A positive discount follows as a separate p- command.
        /// </summary>
        public override bool RenglonesFactura(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, decimal montoDescuento, Dictionary<string, string> ComandoAux)
        {
            string monto = string.Empty;
            string cant = string.Empty;

            int IndicadorImpuesto = 2;

            if (ComandoAux.ContainsKey("FLAG1")) IndicadorImpuesto = Convert.ToInt32(ComandoAux["FLAG1"].ToString());
            // When ComandoAux has entries, the TASA value is used as the marker. If TASA is
            // missing, the line goes out exempt.
            if (ComandoAux.Count > 0)
            {
                if (ComandoAux.ContainsKey("TASA")) lcadena = ComandoAux["TASA"].ToString();
                else lcadena = " ";
                if (ComandoAux.ContainsKey("FLAG1")) IndicadorImpuesto = Convert.ToInt32(ComandoAux["FLAG1"].ToString());
            }
            else if (tasa.Trim() == "!" || tasa.Trim() == "\"" || tasa.Trim() == "#")
            {
                // Without ComandoAux entries, tasa is accepted only as one of the three markers
                // that validarTasas assigns to the G, R and A rates. Any other tasa, including a
                // numeric one, becomes the blank marker that validarTasas maps to rate 0.00.
                lcadena = tasa.Trim();
            }
            else
            {
                lcadena = " ";
            }

            // The price uses pEnteraMonto and pDecimalMonto, and the quantity uses the quantity
            // counts, all set by cargarConfiguracionImpresora.
            monto = DecimalToStringPrint(precio, pEnteraMonto, pDecimalMonto);
            cant = DecimalToStringPrint(cantidad, pEnteraCantidad, pDecimalCantidad);

            // Padding to 37 and then cutting to 36 always yields exactly 36 characters. Pan
            // becomes Pan plus 33 spaces, and a 50-character name keeps only its first 36.
            descripcion = descripcion.Trim().PadRight(37, ' ');

            lcadena = lcadena + monto + cant + (descripcion.Length > 36 ? descripcion.Substring(0, 36) : descripcion);

            port_status = Mi_Enlace.SendCmd(lcadena);

            if (descuento > 0)
            {

                // The discount is formatted with the discount digit counts and stored in cant.
                // When descuento is zero or negative, nothing is sent and the item's own answer is
                // returned.
                cant = DecimalToStringPrint(descuento, pEnteraDescuento, pDecimalDescuento);
                lcadena = "p-";
                lcadena += cant;
                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            return port_status;
        }

        /// <summary>
        /// Both partial-closing entry points hand off to CierreFacturaParcialInterno with an empty
        /// footer.
        /// </summary>
        public override bool CierreFacturaParcial3085(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
        }

        // Cierre de factura parcial
        public override bool CierreFacturaParcial(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
        }

        /// <summary>
        /// Sends 3 and then a single net adjustment. The larger of descuento and recargo decides
        /// the sign, and only their difference is sent. When both are zero or below, neither
        /// command is sent.
        /// </summary>
        public override bool CierreFacturaParcialInterno(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo, string MensajeFooter)
        {
            string monto = string.Empty;

            if (descuento > 0 || recargo > 0)
            {
                lcadena = "3";
                port_status = Mi_Enlace.SendCmd(lcadena);
                // Example: descuento 10 and recargo 3 send p- with 7. Recargo 8 and descuento 5
                // send p+ with 3. Equal values fall into the else branch and send p- with 0.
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

                monto = DecimalToStringPrint(recargo, pEnteraDescuento, pDecimalDescuento);
                lcadena = lcadena + monto;
                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            // The two footer lines go out, in slots i00 and i01, only when MensajeFooter is
            // exactly DECRETO3085.
            if (MensajeFooter.Equals("DECRETO3085"))
            {
                lcadena = "i00SE APLICARA REBAJA DEL I.V.A.";
                port_status = Mi_Enlace.SendCmd(lcadena);

                lcadena = "i01SEGUN DECRETO 3.085/G.0.41.239";
                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            // The answer to w is not stored. The returned value is therefore the answer to the
            // last adjustment or footer command, or whatever port_status held when neither ran.
            lcadena = "w";
            Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }


        /// <summary>
        /// Payment keys come from dicformasDePago, visited in descending key order. Only the keys
        /// present in formPago with a positive amount are sent. A null formPago skips the payments
        /// entirely.
        /// </summary>
        public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<string, decimal> formPago)
        {
            string monto;

            if (formPago != null)
            {
                foreach (KeyValuePair<string, string> EntryFormasPago in dicformasDePago.OrderByDescending(key => key.Key))
                {
                    if (formPago.ContainsKey(EntryFormasPago.Key))
                    {
                        if (formPago[EntryFormasPago.Key] > 0)
                        {
                            monto = DecimalToStringPrint(formPago[EntryFormasPago.Key], pEnteraFormPago, pDecimalFormPago);

                            // Each payment is sent as 2 followed by the key and the amount
                            // formatted with the payment digit counts. The first refused payment
                            // throws at once, so the payments after it are never sent.
                            port_status = Mi_Enlace.SendCmd("2" + EntryFormasPago.Key + monto);
                            if (!port_status)
                                throw new Exception(ObtenerError());
                        }
                    }
                }
            }

            // This overload returns 1 when the printer accepts the payments and the closing "199";
            // otherwise it throws.
            port_status = Mi_Enlace.SendCmd("3"); // Cierre y Pago
            // The answers to 3 and 101 are overwritten before any check is made.
            port_status = Mi_Enlace.SendCmd("101");
            port_status = Mi_Enlace.SendCmd("199");
            if (!port_status)
                throw new Exception(ObtenerError());
            int Status = 1;

            return Status;
        }

        /// <summary>
        /// Same closing flow with an IGTF split. After subtotalling, the part of the 20 to 24
        /// payments that exceeds pBaseIGTF is removed from its payment and sent separately, after
        /// the ordinary payments.
        /// </summary>
        public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<string, decimal> formPago, decimal pBaseIGTF)
        {
            string monto;
            bool Caso_22_24 = false;
            decimal monto_desc_22_24 = 0, montoIGTF =0;


            port_status = Mi_Enlace.SendCmd("3"); // Nos posicionamos en Sub Totalizar

            if (formPago != null)
            {
                // Keys are matched by substring, so any key that contains 20, 21, 22, 23 or 24
                // adds its positive amount to monto_desc_22_24.
                foreach (KeyValuePair<string, decimal> EntryFormasPago in formPago.Where(key => key.Key.Contains("20") || key.Key.Contains("21") || key.Key.Contains("22") || key.Key.Contains("23") || key.Key.Contains("24") ))
                {
                    if (EntryFormasPago.Value > 0)
                    {
                        monto_desc_22_24 = monto_desc_22_24 + EntryFormasPago.Value;

                        // The flag is rewritten on each positive entry, so it ends up reflecting
                        // the last such entry the dictionary yields. It is true when that key
                        // appears inside the text 22_23_24, as 22, 23 and 24 do.
                        if ("22_23_24".IndexOf(EntryFormasPago.Key) >= 0)
                            Caso_22_24 = true;
                        else
                            Caso_22_24 = false;
                    }
                }

                // Example: formPago holds 20 with 150 and pBaseIGTF is 100. montoIGTF is 50, so
                // formPago 20 drops to 100. The loop then sends 220 with 100, if dicformasDePago
                // has key 20, and the block below sends 220 with 50.
                montoIGTF = monto_desc_22_24 - pBaseIGTF;

                if (montoIGTF > 0)
                {
                    // This writes into the caller's dictionary, so the reduced amount is still
                    // there after the call returns.
                    if (Caso_22_24)
                        formPago["22"] = formPago["22"] - montoIGTF;
                    else
                        formPago["20"] = formPago["20"] - montoIGTF;
                }

                // Runs after the reduction, so the ordinary payment lines carry the amounts
                // without the excess.
                foreach (KeyValuePair<string, string> EntryFormasPago in dicformasDePago.OrderByDescending(key => key.Key))
                {
                    if (formPago.ContainsKey(EntryFormasPago.Key))
                    {
                        if (formPago[EntryFormasPago.Key] > 0)
                        {
                            monto = DecimalToStringPrint(formPago[EntryFormasPago.Key], pEnteraFormPago, pDecimalFormPago);
                            port_status = Mi_Enlace.SendCmd("2" + EntryFormasPago.Key + monto);
                            if (!port_status)
                                throw new Exception(ObtenerError());
                        }
                    }
                }

                if (montoIGTF > 0)
                {
                    monto = DecimalToStringPrint(montoIGTF, pEnteraFormPago, pDecimalFormPago);

                    // The excess goes out under payment key 22 or key 20, depending on Caso_22_24.
                    if (Caso_22_24)
                        port_status = Mi_Enlace.SendCmd("222" + monto);
                    else
                        port_status = Mi_Enlace.SendCmd("220" + monto);
                    if (!port_status)
                        throw new Exception(ObtenerError());
                }
            }

            // AmountPayable from a fresh S2 snapshot decides whether 101 is sent. At zero or
            // below, 101 is skipped.
            EstatusS2 = Mi_Enlace.GetS2PrinterData();

            if (EstatusS2.AmountPayable > 0)
            {
                port_status = Mi_Enlace.SendCmd("101");
            }

            // This overload returns 1 when the printer accepts the payments and the closing "199";
            // otherwise it throws.
            port_status = Mi_Enlace.SendCmd("199");
            if (!port_status)
                throw new Exception(ObtenerError());
            int Status = 1;

            return Status;
        }

        /// <summary>
        /// Realiza el cierre de la nota de devolución
        /// </summary>
        /// <param name="tipo">Tipo de nota de devolución</param>
        /// <param name="telef">Teléfono del cliente que devuelve</param>
        /// <param name="direc">Dirección del cliente que devuelve</param>
        /// <param name="vendedor">Código del vendedor</param>
        /// <param name="turno">Turno de atención del vendedor</param>
        /// <param name="num_fac">Número de la factura origen de la devolución</param>
        /// <param name="caja">Caja donde se atendió al cliente que devuelve</param>
        /// <param name="sucursal">Identificador de la sucursal de atención</param>
        /// <param name="cajero">Código del cajero</param>
        /// <param name="totalItems">Número de ítms (renglones) agregados en la nota de devolución</param>
        /// <param name="vuelto">Valor del vuelto</param>
        /// <returns>Retorna verdadero si la operación es exitosa</returns>
        public override bool CierreDevolucion(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto)
        {
            // Closes a return by subtotal, full payment "101", then "199"; it returns true
            // when the printer accepts the closing "199", and throws otherwise.
            lcadena = "3";
            port_status = Mi_Enlace.SendCmd(lcadena);
            lcadena = "101";
            port_status = Mi_Enlace.SendCmd(lcadena);

            port_status = Mi_Enlace.SendCmd("199");
            if (!port_status)
                throw new Exception(ObtenerError());

            return true;
        }

        /// <summary>
        /// Return closing with IGTF. After subtotalling, a positive biIGTF is sent as a payment
        /// under key 20, and a refusal throws. Then 101 is sent only if AmountPayable is still
        /// positive, and finally 199, whose failure throws.
        /// </summary>
        public override bool CierreDevolucion(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal biIGTF)
        {
            port_status = Mi_Enlace.SendCmd("3"); // Nos posicionamos en Sub Totalizar

            if (biIGTF > 0)
            {
                string monto = DecimalToStringPrint(biIGTF, pEnteraFormPago, pDecimalFormPago);
                port_status = Mi_Enlace.SendCmd("220" + monto);
                if (!port_status)
                    throw new Exception(ObtenerError());
            }


            EstatusS2 = Mi_Enlace.GetS2PrinterData();

            if (EstatusS2.AmountPayable > 0)
            { 
                port_status = Mi_Enlace.SendCmd("101");
            }

            port_status = Mi_Enlace.SendCmd("199");
            if (!port_status)
                throw new Exception(ObtenerError());

            return true;
        }

        public string quita(string cadena)
        {
            return string.Empty;
        }

        /// <summary>
        /// Sends a fixed command string and returns the answer as the text True or False.
        /// </summary>
        public override string Modelo2()
        {
            lcadena = "201000000003000";
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status.ToString();
        }

        /// <summary>
        /// Opens a return header after closing and reopening the link. The default path sends slot
        /// lines followed by the starred fields iS*, iR*, iI*, iF* and iD*. A custom XML block is
        /// read from I100 or I101, as in EncabezadoFactura.
        /// </summary>
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol)
        {

            Mi_Enlace.CloseFpCtrl();
            Mi_Enlace.OpenFpCtrl(PuertoImpresora);

            if (!direccion.ToLower().Contains("<custom>"))
            {
                #region Encabezado Comun
                // The client is cut to 30 characters, and the address to 34 characters after its
                // Dirc: prefix. Longer values are truncated rather than rejected.
                if (cliente.Length > 30) lcadena = "iS*" + cliente.Substring(0, 30); else lcadena = "iS*" + cliente;
                port_status = Mi_Enlace.SendCmd(lcadena);

                lcadena = "i01C.I./R.I.F. : " + rif;
                port_status = Mi_Enlace.SendCmd(lcadena);

                if (direccion.Length > 34) lcadena = "i02Dirc: " + direccion.Substring(0, 34); else lcadena = "i02Dirc: " + direccion;
                port_status = Mi_Enlace.SendCmd(lcadena);

                lcadena = "i03Tlf: " + telefono;
                port_status = Mi_Enlace.SendCmd(lcadena);

                lcadena = "i04Dev: " + Ndevol.Trim();
                port_status = Mi_Enlace.SendCmd(lcadena);
                #endregion

                lcadena = "iR*" + rif;
                port_status = Mi_Enlace.SendCmd(lcadena);

                lcadena = "iI*" + serial.Trim();
                port_status = Mi_Enlace.SendCmd(lcadena);

                lcadena = "iF*" + Nfact_profit.Trim();
                port_status = Mi_Enlace.SendCmd(lcadena);

                // Only the first ten characters of fechafact are sent, so it must have at least
                // ten or Substring throws.
                lcadena = "iD*" + fechafact.Substring(0, 10);
                port_status = Mi_Enlace.SendCmd(lcadena);
            }
            else
            {
                XDocument encabezado = XDocument.Parse(direccion);
                int numLineaS = 1;
                int numLineaI = 1;

                IEnumerable<XElement> Lineas = encabezado.Element("custom").Descendants("I100").Descendants("linea");
                if (Lineas.Count() == 0)
                    Lineas = encabezado.Element("custom").Descendants("I101").Descendants("linea");

                // In custom mode the first line is sent as the client ("iS*"), the third as the
                // RIF ("iR*"), and the others as "i" plus a two digit count of their own, from 01.
                foreach (var item in Lineas)
                {
                    // Example with five lines L1 to L5: the commands sent are iS*L1, i01L2, iR*L3,
                    // i02L4 and i03L5.
                    if (numLineaS == 1)
                        lcadena = "iS*" + item.Value;
                    else if (numLineaS == 3)
                        lcadena = "iR*" + item.Value;
                    else
                    {
                        lcadena = "i" + numLineaI.ToString("0#") + item.Value;
                        numLineaI++;
                    }


                    port_status = Mi_Enlace.SendCmd(lcadena);

                    numLineaS++;
                }
            }

            // A refused command does not throw here, unlike in the invoice header. The caller only
            // gets the last answer.
            return port_status;
        }

        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol, string tipo, string ncf, string ncf_afec, string exonerado, string Nfac_afec)
        {
            return true;
        }

        // Venta En Devolución
        public override bool RenglonesDevolucion(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, Dictionary<string, string> ComandoAux)
        {
            string monto = string.Empty;
            string cant = string.Empty;
            decimal valorAuxTasa;
            int IndicadorImpuesto = 2;

            // ComandoAux takes priority over tasa. With no TASA key the line goes out exempt, and
            // IndicadorImpuesto is not used later in this method.
            if (ComandoAux.Count > 0)
            {
                if (ComandoAux.ContainsKey("TASA")) lcadena = ComandoAux["TASA"].ToString();
                else lcadena = "d0";
                if (ComandoAux.ContainsKey("FLAG1")) IndicadorImpuesto = Convert.ToInt32(ComandoAux["FLAG1"].ToString());
            }
            else if (decimal.TryParse(tasa, out valorAuxTasa))
            {

                // Numeric rates map to fixed markers: 12 or 16 give d1, 8 gives d2, 22 gives d3,
                // and any other number, 0 included, gives d0. For example, tasa 16.00 parses to 16
                // and selects d1.
                if (valorAuxTasa == 12 || valorAuxTasa == 16)
                {
                    lcadena = "d1";
                }
                else
                    if (valorAuxTasa == 8)
                    {
                        lcadena = "d2";
                    }
                    else
                        if (valorAuxTasa == 22)
                        {
                            lcadena = "d3";
                        }
                        else
                        {
                            lcadena = "d0";
                        }
            }
            else if (tasa.Trim() == "d1" || tasa.Trim() == "d2" || tasa.Trim() == "d3")
            {
                // A non-numeric tasa is accepted only as d1, d2 or d3, taken literally. Anything
                // else, such as an empty string, becomes d0.
                lcadena = tasa.Trim();
            }
            else
            {
                lcadena = "d0";
            }

            monto = DecimalToStringPrint(precio, pEnteraMonto, pDecimalMonto);
            cant = DecimalToStringPrint(cantidad,pEnteraCantidad,pDecimalCantidad);

            // Same 36-character description rule as the sale items, followed by the same optional
            // p- discount.
            descripcion = descripcion.Trim().PadRight(37, ' ');
            lcadena = lcadena + monto + cant + (descripcion.Length > 36 ? descripcion.Substring(0, 36) : descripcion);
            port_status = Mi_Enlace.SendCmd(lcadena);

            if (descuento > 0)
            {
                lcadena = "p-";
                cant = DecimalToStringPrint(descuento, pEnteraDescuento, pDecimalDescuento);
                lcadena += cant;
                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            return port_status;
        }

        /// <summary>
        /// Devuelve un renglón enviando a la impresora la tasa, el precio, la cantidad y la descripción del producto.
        /// </summary>
        /// <param name="tasa">Tasa de impuesto del producto</param>
        /// <param name="cantidad">Cantidad del producto que se dvuelve</param>
        /// <param name="precio">Precio del producto</param>
        /// <param name="descripcion">Descripción del producto</param>
        /// <param name="codigo">Código del producto</param>
        /// <param name="descuento">Descuento del renglón</param>
        /// <returns>Retorna verdadero si la impresora fiscal responde correctamente</returns>
        public override bool DevuelveRenglon(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento)
        {
            string monto = string.Empty;
            string cant = string.Empty;
            lcadena = string.Empty;

            // Uses the same numeric mapping as RenglonesDevolucion, but with single marker
            // characters. A tasa that does not parse as a number makes Convert.ToDecimal throw
            // before anything is sent.
            decimal valorAuxTasa = System.Convert.ToDecimal(tasa);
            if (valorAuxTasa == 12 || valorAuxTasa == 16)
                lcadena = "¡"; //Status IVA
            else if (valorAuxTasa == 8)
                lcadena = "¢"; //Status IVA
            else if (valorAuxTasa == 22)
                lcadena = "£"; //Status IVA
            else
                lcadena += (char)System.Convert.ToInt32("A0", 16);//NO AFECTO


            monto = DecimalToStringPrint(precio, pEnteraMonto, pDecimalMonto);
            cant = DecimalToStringPrint(cantidad, pEnteraCantidad, pDecimalCantidad);

            descripcion = descripcion.Trim().PadRight(37, ' ');
            lcadena = lcadena + monto + cant + (descripcion.Length > 36 ? descripcion.Substring(0, 36) : descripcion);

            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status;
        }

        public override bool LimpiaBuffer()
        {
            lcadena = "e";
            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status;
        }

        /// <summary>
        /// Anula una factura emitida
        /// </summary>
        /// <returns>Retorna verdadero si la impresora fiscal responde el comando de anulación de factura</returns>
        public override bool AnularFactura()
        {
            lcadena = "7";
            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status;
        }

        /// <summary>
        /// The capability answers in this class are constants and never query the printer.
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

        /// <summary>
        /// Non-fiscal documents use prefix 800 both to open with a fixed title and for each text
        /// line, and prefix 810 for the closing line.
        /// </summary>
        public override bool AbreDocumentoNOFiscal()
        {
            lcadena = "800Documento No Fiscal";
            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status;
        }

        public override bool RenglonDocumentoNOFiscal(string linea)
        {
            lcadena = "800" + linea;
            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status;
        }

        public override bool CierreDocumentoNOFiscal(string linea)
        {
            lcadena = "810" + linea;
            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status;
        }

        /// <summary>
        /// Uploads S1 status to nombre.txt in the working directory and returns the line at
        /// zero-based index 11, the twelfth line. A failed upload throws, and a file with fewer
        /// lines returns null.
        /// </summary>
        public override string UltimoZ()
        {
            port_status = Mi_Enlace.UploadStatusCmd("S1", "nombre.txt");
            if (!port_status)
                throw new Exception(ObtenerError());
            string linea = null;
            using (StreamReader leer = new StreamReader("nombre.txt"))
            {
                Int32 i = 0;
                while ((linea = leer.ReadLine()) != null)
                {
                    if (i == 11)
                    {
                        break;
                    }
                    i++;
                }
            }
            return linea;
        }

        /// <summary>
        /// Returns index 2, the third line, of the same upload. The upload answer is stored but not
        /// checked, so the file is read either way.
        /// </summary>
        public override string UltimaFactura()
        {
            EstatusS1 = Mi_Enlace.GetS1PrinterData();
            port_status = Mi_Enlace.UploadStatusCmd("S1", "nombre.txt");
            string linea = null;
            using (StreamReader leer = new StreamReader("nombre.txt"))
            {
                Int32 i = 0;
                while ((linea = leer.ReadLine()) != null)
                {
                    if (i == 2)
                    {
                        break;
                    }
                    i++;
                }
            }
            return linea;
        }

        /// <summary>
        /// Returns index 6, the seventh line, of the same S1 upload. A file with fewer lines
        /// returns null.
        /// </summary>
        public override string UltimaNC()
        {
            port_status = Mi_Enlace.UploadStatusCmd("S1", "nombre.txt");
            string linea = null;
            using (StreamReader leer = new StreamReader("nombre.txt"))
            {
                Int32 i = 0;
                while ((linea = leer.ReadLine()) != null)
                {
                    if (i == 6)
                    {
                        break;
                    }
                    i++;
                }
            }
            return linea;
        }

        /// <summary>
        /// Returns index 13, the fourteenth line, of the same S1 upload. A file with fewer lines
        /// returns null.
        /// </summary>
        public override string SerialImpre()
        {
            port_status = Mi_Enlace.UploadStatusCmd("S1", "nombre.txt");
            string linea = null;
            using (StreamReader leer = new StreamReader("nombre.txt"))
            {
                Int32 i = 0;
                while ((linea = leer.ReadLine()) != null)
                {
                    if (i == 13)
                    {
                        break;
                    }
                    i++;
                }
            }
            return linea;
        }

        /// <summary>
        /// Reopens the port and returns the answer of CheckFPrinter. The two caught exception types
        /// become false, and any other exception reaches the caller.
        /// </summary>
        public override bool ProbarConexion()
        {
            try
            {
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

        /// <summary>
        /// Returns the first iLongitud characters, or an empty string when iLongitud exceeds the
        /// length. ABCDE with 3 gives ABC, AB with 3 gives an empty string, and a zero or negative
        /// length also gives an empty string.
        /// </summary>
        public string FuncionLeft(string sCadena, int iLongitud)
        {
            // LEFT 
            string sResultado = string.Empty;
            if (iLongitud > sCadena.Length)
            { return string.Empty; }
            else
            {
                for (int i = 0; i < iLongitud; i++)
                    sResultado += sCadena[i].ToString();
                {
                    return sResultado;
                }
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

        /// <summary>
        /// Sends the text with an @ prefix and reports true, whatever the printer answered.
        /// </summary>
        public override bool RenglonesComentario(string linea)
        {
            port_status = Mi_Enlace.SendCmd("@" + linea);
            return true;
        }

        public override bool ManejaComentario()
        {
            return true;
        }

        public override bool ManejaComentarioFinal() { return false; }

        public override void imprimeComentarioFinal(string comentario, string vendedor, string turno, string num_fac, string caja, string sucursal, string supervisor, string items)
        {
            throw new NotImplementedException("imprimeComentarioFinal");
        }

        public override string[] MensajeError()
        {
            throw new NotImplementedException("MensajeError");
        }

        /// <summary>
        /// Same net discount or surcharge logic as CierreFacturaParcialInterno, but without the
        /// footer and the closing w command.
        /// </summary>
        public override bool CierreDevolucionParcial(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo)
        {
            string monto = string.Empty;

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

                monto = DecimalToStringPrint(recargo, pEnteraDescuento, pDecimalDescuento);
                lcadena = lcadena + monto;
                port_status = Mi_Enlace.SendCmd(lcadena);
            }
            return port_status;
        }

        /// <summary>
        /// Builds a readable status message. The trimmed Status_Error supplies the fiscal state
        /// from its first two characters and the printer error from characters 2 to 6, trimmed.
        /// </summary>
        private string ObtenerError()
        {

            Dictionary<string, string> EstatusFiscal = new Dictionary<string, string>() 
                { 
                    {"00","Status Desconocido"},
                    {"01","En Modo Prueba y en Espera"},
                    {"02","En Modo Prueba y Emisión de Documentos Fiscales"},
                    {"03","En Modo Prueba y Emisión de Documentos No Fiscales"},
                    {"04","En Modo Fiscal y en Espera"},
                    {"05","En Modo Fiscal y Emisión de Documentos Fiscales"},
                    {"06","En Modo Fiscal y Emisión de Documentos No Fiscales"},
                    {"07","En Modo Fiscal y Cercana Carga Completa De La Memoria Fiscal Y en Espera"},
                    {"08","En Modo Fiscal y Cercana Carga Completa De La Memoria Fiscal Y en Emisión de Documentos Fiscales"},
                    {"09","En Modo Fiscal y Cercana Carga Completa De La Memoria Fiscal Y en Emisión de Documentos No Fiscales"},
                    {"10","En Modo Fiscal y Carga Completa De La Memoria Fiscal Y en Espera"},
                    {"11","En Modo Fiscal y Carga Completa De La Memoria Fiscal Y en Emisión de Documentos Fiscales"},
                    {"12","En Modo Fiscal y Carga Completa De La Memoria Fiscal Y en Emisión de Documentos No Fiscales"}
                };


            Dictionary<string, string> ErroresImpresora = new Dictionary<string, string>() 
                { 
                    {"00","No hay Error"},
                    {"01","Fin en la Entrega de papel"},
                    {"02","Error de índole Mecánico en la entrega de Papel"},
                    {"03","Fin en la Entrega de papel y Error Mecánico"},
                    {"80","Comando Invalido / Valor Invalido"},
                    {"84","Tasa Invalida"},
                    {"88","No hay Asignadas Directivas"},
                    {"92","Comando Invalido"},
                    {"96","Error Fiscal"},
                    {"100","Error de la Memoria Fiscal"},
                    {"108","Memoria Fiscal llena"},
                    {"112","Buffer Completo (Debe enviar el Comando de Reinicio)"},
                    {"128","Error en la Comunicación"},
                    {"137","No Hay Respuesta"},
                    {"144","Error LRC"},
                    {"145","Error Interno API"},
                    {"153","Error en la Apertura del Archivo"}
                };


            Mi_Enlace.ReadFpStatus();
            string error = Mi_Enlace.Status_Error.Trim();
            string esfiscal = error.Substring(0, 2);
            // Status_Error needs at least seven characters after trimming, or Substring throws.
            // Example: for 04   80, the state is 04 and the five characters after it trim to 80.
            string errorImpresora = error.Substring(2, 5).Trim();
            string estatusImpresora = string.Empty;
            // An unknown code leaves the looked-up text null, and the concatenation prints it as
            // empty text, so the message still shows the raw codes.
            EstatusFiscal.TryGetValue(esfiscal, out estatusImpresora);

            string mensajeError = string.Empty;
            ErroresImpresora.TryGetValue(errorImpresora, out mensajeError);

            return "Estado: " + esfiscal + ".  " + estatusImpresora + ".  Error: " + errorImpresora + ".   " + mensajeError;

        }

        public override bool ErrorEstatus()
        {
            Dictionary<string, string> ErroresImpresora = new Dictionary<string, string>() 
                { 
                    {"01","Fin en la Entrega de papel"},
                    {"02","Error de índole Mecánico en la entrega de Papel"},
                    {"03","Fin en la Entrega de papel y Error Mecánico"},
                    {"80","Comando Invalido / Valor Invalido"},
                    {"84","Tasa Invalida"},
                    {"88","No hay Asignadas Directivas"},
                    {"92","Comando Invalido"},
                    {"96","Error Fiscal"},
                    {"100","Error de la Memoria Fiscal"},
                    {"108","Memoria Fiscal llena"},
                    {"112","Buffer Completo (Debe enviar el Comando de Reinicio)"},
                    {"128","Error en la Comunicación"},
                    {"137","No Hay Respuesta"},
                    {"144","Error LRC"},
                    {"145","Error Interno API"},
                    {"153","Error en la Apertura del Archivo"}
                };

            Mi_Enlace.ReadFpStatus();
            // Unlike ObtenerError, this splits Status_Error on single spaces and takes the third
            // part as the error code, so it needs at least three parts. A listed code throws
            // ErrorStatusException with its text. 00 is not listed, so a status with no error
            // returns true.
            if (ErroresImpresora.Keys.Count(codigo => codigo == Mi_Enlace.Status_Error.Split(' ')[2]) > 0)
                throw new ErrorStatusException(ErroresImpresora[Mi_Enlace.Status_Error.Split(' ')[2]]);

            return true;
        }

        public override short TipoComentarioRenglon()
        {
            return 1;
        }

        /// <summary>
        /// Takes seven characters starting at index 1 and sends them as both numbers of the range.
        /// 00012345 becomes RF followed by 0012345 twice. The input needs at least eight
        /// characters.
        /// </summary>
        public override bool ReimprimirFactura(string sNumeroFiscal)
        {
            sNumeroFiscal = sNumeroFiscal.Substring(1, 7);
            lcadena = "RF" + sNumeroFiscal + sNumeroFiscal;
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }

        /// <summary>
        /// Same number handling as ReimprimirFactura, but with the RC prefix.
        /// </summary>
        public override bool ReimprimirNotaDeCredito(string sNumeroFiscal)
        {
            sNumeroFiscal = sNumeroFiscal.Substring(1, 7);
            lcadena = "RC" + sNumeroFiscal + sNumeroFiscal;
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }

        public override bool ReimprimeFactura() { return true; }

        public override bool ReimprimeNotaDeCredito() { return true; }

        public override bool Permite100x100DescRenglon() { return true; }

        /// <summary>
        /// Matches pDecimalCantidad, which cargarConfiguracionImpresora sets to 3 in every case.
        /// </summary>
        public override int DecimalesCantidad() { return 3; }

        public override string TotalFactEnCurso()
        {
            return "";
        }

        public override string ModoImpre()
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Returns an empty string when the configured rates and the printer's tax types agree,
        /// otherwise the first mismatch message. Along the way it rebuilds TasasImpuestosVenta: !
        /// for G, a double quote for R, # for A, and a blank for 0.00.
        /// </summary>
        public override string validarTasas(Dictionary<string, decimal> pTasasImpuestos)
        {
            EstatusS3 = Mi_Enlace.GetS3PrinterData();

            string TasaGeneral , TasaReducida, TasaLujo; 
            string TasaIgtf = DecimalToStringPrint(0.0M, 02, 02);;

            // Printer and system rates are both formatted with two integer and two decimal digits,
            // so the comparison is made between formatted texts rather than decimal values.
            TasaGeneral = DecimalToStringPrint(Convert.ToDecimal(EstatusS3.Tax1), 02, 02);
            TasaReducida = DecimalToStringPrint(Convert.ToDecimal(EstatusS3.Tax2), 02, 02);
            TasaLujo = DecimalToStringPrint(Convert.ToDecimal(EstatusS3.Tax3),02,02);

            // System flag 50 chooses the IGTF rate to compare against: 0 gives zero, 1 gives
            // TaxIGTF, and any other value keeps the zero default.
            if (EstatusS3.AllSystemFlags[50].Equals(0))
                TasaIgtf = DecimalToStringPrint(0.0M, 02, 02);
            else if (EstatusS3.AllSystemFlags[50].Equals(1))  
                     TasaIgtf = DecimalToStringPrint(Convert.ToDecimal(EstatusS3.TaxIGTF), 02, 02);

            string respuesta = string.Empty;

            TasasImpuestosVenta = new Dictionary<decimal, string>();

            string valorTasaImpresora;

            // Only the keys G, R, A and II are checked, and other keys are ignored. An early
            // return leaves TasasImpuestosVenta with only the entries added before the mismatch.
            foreach (KeyValuePair<string, decimal> EntryTasas in pTasasImpuestos)
            {
                valorTasaImpresora = DecimalToStringPrint(EntryTasas.Value, 02, 02);

                if (EntryTasas.Key.Equals("G"))
                {
                    if (!valorTasaImpresora.Equals(TasaGeneral))
                        return respuesta = "La tasa General de la impresora no coincide con el valor configurado en el sistema.";

                    // A rate value already present keeps its first marker. If G and R are both
                    // 8.00 and match the printer, 8.00 maps to !.
                    if (!TasasImpuestosVenta.ContainsKey(EntryTasas.Value))
                        TasasImpuestosVenta.Add(EntryTasas.Value, "!");
                }

                if (EntryTasas.Key.Equals("R"))
                {
                    if (!valorTasaImpresora.Equals(TasaReducida))
                        return respuesta = "La tasa Reducida de la impresora no coincide con el valor configurado en el sistema.";

                    if (!TasasImpuestosVenta.ContainsKey(EntryTasas.Value))
                        TasasImpuestosVenta.Add(EntryTasas.Value, "\"");
                }

                if (EntryTasas.Key.Equals("A"))
                {
                    if (!valorTasaImpresora.Equals(TasaLujo))
                        return respuesta = "La tasa Adicional para bienes de consumo de la impresora no coincide con el valor configurado en el sistema.";

                    if (!TasasImpuestosVenta.ContainsKey(EntryTasas.Value))
                        TasasImpuestosVenta.Add(EntryTasas.Value, "#");
                }

                if (EntryTasas.Key.Equals("II"))
                {
                    if (!valorTasaImpresora.Equals(TasaIgtf))
                        return respuesta = "IGTF para pago en moneda internacional de la impresora no coincide con el valor configurado en el sistema.";
                }
            }

            //Esta tasa esta por defecto en la impresora.
            if (!TasasImpuestosVenta.ContainsKey(0.00M))
                TasasImpuestosVenta.Add(0.00M, " ");

            /*Verificar los tipos de tasa configurdas.
            Impuesto 1 =Tax1 = Tasa general             =Tax Rate 1 Status, 1:+, 2:Not used, 3:*, 4:!
            Impuesto 2=Tax2 = Tasa reducida             = Tax Rate 2 Status, 1:+, 2:Not used, 3:*, 4:!
            Impuesto 3 = Tax3 = Impuesto Adicional para bienes de LUJO =Tax Rate 3 Status, 1:+, 2:Not used, 3:*, 4:!
            Impuesto 4 = TaxIGTF*/
            if (!EstatusS3.TypeTax1.ToString().Equals("2"))
                return respuesta = "La impresora tiene configurado en el impuesto 1 el tipo de tasa incluido , lo cual no es compatible con la configuración del sistema. Por favor configure el tipo de tasa como Excluido";
            else if (!EstatusS3.TypeTax2.ToString().Equals("2"))
                return respuesta = "La impresora tiene configurado en el impuesto 2 el tipo de tasa incluido , lo cual no es compatible con la configuración del sistema. Por favor configure el tipo de tasa como Excluido";
            else if (!EstatusS3.TypeTax3.ToString().Equals("2"))
                return respuesta = "La impresora tiene configurado en el impuesto 3 el tipo de tasa incluido , lo cual no es compatible con la configuración del sistema. Por favor configure el tipo de tasa como Excluido";
            else if (!EstatusS3.TypeTaxIGTF.ToString().Equals("2"))
                return respuesta = "La impresora tiene configurado en el impuesto 4 el tipo de tasa incluido , lo cual no es compatible con la configuración del sistema. Por favor configure el tipo de tasa como Excluido";
            else
                return respuesta;
        }

        /// <summary>
        /// Resets the digit counts to their defaults and then adjusts them from system flag 21. The
        /// fields are static, so the result applies to every instance.
        /// </summary>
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

            EstatusS3 = Mi_Enlace.GetS3PrinterData();

            long FlagDecCantidad = (long)EstatusS3.AllSystemFlags[21];

            // Flag values not listed, 0 included, keep amounts at 8 integer and 2 decimal digits.
            // Cases 1 and 2 keep ten amount digits in total but shift them toward decimals. Case
            // 30 also widens the quantity and payment fields.
            switch (FlagDecCantidad)
            {
                case 1: //01 - Decimals in Item Amount, 00, 01, 02, 03
                    pEnteraMonto = 7;
                    pDecimalMonto = 3;
                    break;
                case 2:
                    pEnteraMonto = 6;
                    pDecimalMonto = 4;
                    break;
                case 11: //11 - No Decimal in Item Amount, 00, 01.
                    pEnteraMonto = 11;
                    pDecimalMonto = 1;
                    break;
                case 12:
                    pEnteraMonto = 12;
                    pDecimalMonto = 0;
                    break;
                case 30: //30 - No Decimal in Quantity, 3 Decimals in Item Amount, Absolute, 00, 01, 02, 03
                    pEnteraMonto = 14;
                    pDecimalMonto = 2;
                    pEnteraCantidad = 14;
                    pDecimalCantidad = 3;
                    pEnteraFormPago = 15;
                    pDecimalFormPago =2;
                    break;
                default:
                    break;
            }
        }

        public override bool manejaIGTF()
        {
            return true;
        }
    }
}
