/*
 * Drives a fiscal receipt printer through the shared TFHKADIR.Tfhka link. It builds fixed-width
 * text commands and sends each one with SendCmd. For a sale, EncabezadoFactura reopens the port,
 * opens the drawer and sends header lines. RenglonesFactura then sends one command per item,
 * CierreFacturaParcial sends a net discount or surcharge, and CierreFacturaFinal sends payment
 * lines and the closing command; return documents use the Devolucion counterparts. The lcadena and
 * port_status fields carry the last command and its result from call to call, so several methods
 * return a result left by an earlier send. Failures become exceptions whose text comes from
 * ObtenerError, and the query methods cut fields out of a status report written to nombre.txt.
 */
using System;
using TFHKADIR;
using System.IO;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Xml.Linq;
using System.Linq;
using System.Text;

namespace Impresora
{
    /// <summary>
    /// Implements the Impresora contract for this printer model. Every instance talks to the
    /// printer through the one static Mi_Enlace link rather than a link of its own.
    /// </summary>
    public class TFHKA350Star : Impresora
    {
        #region Variables Globales
        /// <summary>
        /// Backing store for PuertoImpresora; EncabezadoFactura, EncabezadoDevolucion and
        /// ProbarConexion reopen the link on this port each time they run.
        /// </summary>
        string puertoImpresora;
        /// <summary>
        /// Holds the command text being assembled. Almost every method overwrites it, AbrirGaveta
        /// included, so its value is only meaningful right after the method that set it.
        /// </summary>
        public string lcadena;
        public string lcadena2;
        public string lcadena3;
        /// <summary>
        /// Result of the most recent SendCmd from any method. Several methods return it even when
        /// they send nothing themselves, so the value can come from an earlier call.
        /// </summary>
        public bool port_status;
        /// <summary>
        /// Static, so it is shared by all instances; each constructor call replaces it with a new
        /// link for its own port, and that affects every existing instance too.
        /// </summary>
        public static TFHKADIR.Tfhka Mi_Enlace;
        #endregion

        #region Constructor
        /// <summary>
        /// Chains to the port constructor with "COM1" as the default port name.
        /// </summary>
        public TFHKA350Star()
            : this("COM1")
        {
        }

        /// <summary>
        /// Stores the port for later reopen calls, then creates the shared link on that same port.
        /// </summary>
        public TFHKA350Star(string puerto)
        {
            this.PuertoImpresora = puerto;
            // Assigning the static field here means the most recently constructed instance decides
            // which link every instance uses.
            TFHKA350Star.Mi_Enlace = new TFHKADIR.Tfhka(puerto);
        }
        #endregion

        public override string[] MensajeError()
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Fixed comment line width of 40 characters for this model.
        /// </summary>
        public override Int16 LargoComentReng
        {
            get { return 40; }
        }

        #region Propiedades de la Impresora
        /// <summary>
        /// Direccion del puerto de la Impresora Fiscal.
        /// </summary>
        public string PuertoImpresora
        {
            get { return puertoImpresora; }
            set { puertoImpresora = value; }
        }
        #endregion

        /// <summary>
        /// Returns a fixed model identifier; nothing is asked of the printer.
        /// </summary>
        public override string Modelo()
        {
            return "TFHKVENSRP350START";
        }

        /// <summary>
        /// Envía datos del Cliente a la Impresora
        /// </summary>
        /// <param name="cliente">Nombre o Razón Social del Cliente</param>
        /// <param name="rif">RIF o Cédula del Cliente</param>
        /// <param name="direccion">Dirección del Cliente</param>
        /// <param name="telefono">Teléfono del Cliente</param>
        /// <param name="Nfact_profit">Número de Factura o Comprobante Fiscal</param>
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit)
        {
            // Any exception raised inside this block is caught below and replaced, including XML
            // parse errors from a malformed custom header.
            try
            {
                // Closes and reopens the link on PuertoImpresora so the header always goes out on
                // the configured port, whatever state the link was left in.
                Mi_Enlace.CloseFpctrl();
                Mi_Enlace.OpenFpctrl(this.PuertoImpresora);

                // The drawer command's result is ignored here, and it overwrites lcadena before
                // the header lines are built.
                AbrirGaveta();

                // The ToLower check makes the test case-insensitive: any address containing
                // "<custom>" in any casing switches to the XML path.
                if (!direccion.ToLower().Contains("<custom>"))
                {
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
                    // The case-insensitive test above accepts "<CUSTOM>", but Element("custom") is
                    // case-sensitive, so the XML root must be spelled in lowercase to be found.
                    XDocument xDoc = XDocument.Parse(direccion);
                    int contador = 1;

                    // Lines come from "linea" elements under I100. The I101 block is used only
                    // when I100 yields no lines at all.
                    IEnumerable<XElement> xIngre100 = xDoc.Element("custom").Descendants("I100").Descendants("linea");

                    if (xIngre100.Count() == 0)
                        xIngre100 = xDoc.Element("custom").Descendants("I101").Descendants("linea");

                    foreach (XElement Linea100 in xIngre100)
                    {
                        lcadena = "i" + contador.ToString("0#") + Linea100.Value;
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        contador++;
                    }
                }
            }
            catch (Exception)
            {
                // Whatever the caught exception was, the caller receives a new Exception holding
                // the printer's decoded status and error text instead.
                throw new Exception(this.ObtenerError());
            }

            // Only the last sent line decides this. If the custom XML had no lines, nothing was
            // sent and port_status still holds the previous call's result, with the drawer
            // command's result not recorded.
            if (!port_status)
                throw new Exception(this.ObtenerError());

            return port_status;
        }

        /// <summary>
        /// Accepts the extended header parameters but sends nothing and always returns true.
        /// </summary>
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string tipo, string ncf, string exonerado)
        {
            return true;
        }

        /// <summary>
        /// Imprime Reporte Z
        /// </summary>
        /// <returns>True o False</returns>
        public override bool ReporteZ()
        {
            try
            {
                // After sending "I0Z", the calling thread is blocked for 3000 ms before the status
                // is returned.
                port_status = Mi_Enlace.SendCmd("I0Z");
                System.Threading.Thread.Sleep(3000);
                return port_status;
            }
            catch (Exception excep)
            {
                // Rethrows with only the message, so callers see a plain Exception without the
                // original exception type or stack trace.
                throw new Exception(excep.Message);
            }
        }

        /// <summary>
        /// Imprime Reporte X
        /// </summary>
        /// <returns>True o False</returns>
        public override bool ReporteX()
        {
            // Unlike ReporteZ, there is no wait and no exception wrapping; the raw send result is
            // returned.
            port_status = Mi_Enlace.SendCmd("I0X");
            return port_status;
        }

        /// <summary>
        /// Método que envía al detalle de los Items o Renglones de la Factura o Comprobante.
        /// </summary>
        /// <param name="tasa">Tasa de I.V.A. correspondiente al Artículo.
        /// 0=Tasa: 0.00
        /// 1=Sobretasa: 0.00
        /// 2=Tasa/Sobretasa: 0.00
        /// 3=Tasa: 12.00
        /// 4=Sobretasa: 0.00
        /// 5=Tasa/Sobretasa: 12.00
        /// 6=Tasa: 12.00
        /// 7=Sobretasa: 8.00
        /// 8=Tasa/Sobretasa: 15.00
        /// </param>
        /// <param name="cantidad">Cantidad de Artículo</param>
        /// <param name="precio">Precio de Artículo</param>
        /// <param name="descripcion">Descripción del Artículo</param>
        /// <param name="codigo">Código del Artículo</param>
        /// <param name="descuento">Porcentaje de Descuento del Artículo</param>
        /// <returns></returns>
        public override bool RenglonesFactura(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, decimal montoDescuento, Dictionary<string, string> ComandoAux)
        {
            string lcantidad = "00000000";
            string lprecio = "0000000000";
            decimal ltotal = 0;
            double ldescuento = 0;
            string ldec = "0000";
            decimal pDecimalInt;
            int cantEntero = 0;
            int cantDecimal = 0;
            string cantidadCadena = String.Empty;

            // The price field uses dec decimal digits. The default is 2, and a FLAG1 entry in
            // ComandoAux overrides it.
            int dec = 2;
            int multiplicador = 1;
            // Total width of the price field, decimals included. With dec 2, eight digits remain
            // for the integer part.
            int parteEntPrecio = 10;
            int parteDecPrecio = 0;
            long pParteEnteraLong = 0;
            string precioFinal = String.Empty;
            StringBuilder pParteEntera = new StringBuilder("");
            StringBuilder pParteDecimal = new StringBuilder("");
            StringBuilder pCantDecimal = new StringBuilder("");

            // When ComandoAux has any entry, the tasa parameter is ignored entirely. The rate
            // prefix then comes from the TASA key, or " " when that key is missing.
            if (ComandoAux.Count > 0)
            {
                if (ComandoAux.ContainsKey("TASA"))
                    lcadena = ComandoAux["TASA"].ToString();
                else
                    lcadena = " ";

                // Convert.ToInt32 throws FormatException if FLAG1 is not integer text.
                if (ComandoAux.ContainsKey("FLAG1"))
                    dec = Convert.ToInt32(ComandoAux["FLAG1"].ToString());

            }
            else
            {
                // Numeric rates map to a one-character prefix: 12 or 16 give "!", 8 gives a double
                // quote, 22 gives "#". Any other number, 0 included, gives " ".
                if (Decimal.TryParse(tasa, out pDecimalInt))
                {
                    if (pDecimalInt == 12 || pDecimalInt == 16)
                        lcadena = "!";
                    else
                    {
                        if (pDecimalInt == 8)
                            lcadena = "\"";
                        else if (pDecimalInt == 22)
                            lcadena = "#";
                        else
                            lcadena = " ";
                    }
                }
                else
                {
                    // Non-numeric input is accepted only when it is already one of the three
                    // prefix characters; anything else falls back to " ".
                    if (tasa.Trim() == "!" || tasa.Trim() == "\"" || tasa.Trim() == "#")
                    {
                        lcadena = tasa.Trim();
                    }
                    else
                    {
                        lcadena = " ";
                    }
                }
            }

            // The quantity becomes five integer digits plus three truncated decimal digits. For
            // example, 2.5 becomes "00002" + "500" = "00002500", and 1.2345 becomes "00001234".
            // This is why DecimalesCantidad reports 3.
            cantEntero = (int)Decimal.Truncate(cantidad);
            cantDecimal = (int)Decimal.Truncate((cantidad - cantEntero) * 1000);
            cantidadCadena = String.Format("{0:00000}", cantEntero);
            cantidadCadena += String.Format("{0:000}", cantDecimal);

            // Builds 10 to the power dec from a "1" followed by dec zeros: dec 2 gives 100, and
            // dec 0 gives "1", which is 1.
            multiplicador = int.Parse("1" + "".PadRight(dec, '0'));
            pParteEnteraLong = (long)Decimal.Truncate(precio);
            // The fraction is truncated, not rounded. With dec 2, a price of 15.759 gives 75.
            parteDecPrecio = (int)Decimal.Truncate((precio - pParteEnteraLong) * multiplicador);

            // Left pads the integer part so that integer plus decimals fill 10 characters. For
            // 15.75 with dec 2, the pad is 10-(2+2)=6 zeros, giving "00000015". An integer part
            // longer than 10-dec digits makes the width negative, and PadLeft then throws
            // ArgumentOutOfRangeException.
            pParteEntera.Append("".PadLeft(parteEntPrecio - (Convert.ToString(pParteEnteraLong).Trim().Length + dec), '0'));
            pParteEntera.Append(Convert.ToString(pParteEnteraLong).Trim());

            if (dec == 0)
            {
                pCantDecimal.Append("");
            }
            else
            {
                // A zero fraction is written as dec zeros, so 15.00 yields "00".
                if (parteDecPrecio == 0)
                {
                    pCantDecimal.Append("".PadRight(dec, '0'));
                }
                else
                {
                    // Left pads short fractions so that 15.05 yields "05" rather than "5".
                    pCantDecimal.Append("".PadLeft(dec - Convert.ToString(parteDecPrecio).Trim().Length, '0'));
                    pCantDecimal.Append(Convert.ToString(parteDecPrecio).Trim());
                }
            }

            pParteDecimal.Append(pCantDecimal);

            // For 15.75 with dec 2, this gives "0000001575", ten characters.
            precioFinal = (pParteEntera.ToString() + pParteDecimal.ToString());

            ltotal = cantidad * 1000;
            lcantidad += ltotal.ToString();
            lprecio += ldescuento.ToString();

            // Padding to 37 and then cutting to 36 leaves the description at exactly 36 characters
            // for any input length. For example, "Pan" becomes "Pan" followed by 33 spaces.
            descripcion = descripcion.Trim().PadRight(37, ' ');

            // The item command is prefix + 10-character price + 8-character quantity +
            // 36-character description. For rate 12, price 15.75 and quantity 2.5 it starts
            // "!000000157500002500".
            lcadena = lcadena + precioFinal + cantidadCadena +
             (descripcion.Length > 36 ? descripcion.Substring(0, 36) : descripcion);

            // If a discount follows, port_status is overwritten, and the method returns only the
            // discount command's result.
            port_status = Mi_Enlace.SendCmd(lcadena);

            // The percentage is sent as "p-" with two integer and two decimal digits, truncated.
            // For example, 12.5 gives "p-1250" and 5.678 gives "p-0567"; 100 gives three integer
            // digits, so "p-10000".
            if (descuento > 0)
            {
                cantEntero = (int)Decimal.Truncate(descuento);
                cantDecimal = (int)Decimal.Truncate((descuento - cantEntero) * 100);
                cantidadCadena = String.Format("{0:00}", cantEntero);
                cantidadCadena += String.Format("{0:00}", cantDecimal);
                descuento = descuento * 100;
                ldec = descuento.ToString();
                ldec = "0000" + ldec;
                lcadena = "p-";
                lcadena += cantidadCadena;

                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            return port_status;
        }
        #region Descuentos y Recargos (Generales)

        /// <summary>
        /// Both public entry points forward to CierreFacturaParcialInterno with an empty footer
        /// marker, so neither of them sends the footer lines.
        /// </summary>
        public override bool CierreFacturaParcial3085(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            return this.CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
        }

        public override bool CierreFacturaParcial(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            return this.CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
        }

        /// <summary>
        /// Sends one net adjustment for the document: the larger of descuento and recargo, minus
        /// the smaller. Footer lines are sent only when MensajeFooter is exactly "DECRETO3085".
        /// </summary>
        public override bool CierreFacturaParcialInterno(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo, string MensajeFooter)
        {
            int cantEntero = 0;
            int cantDecimal = 0;
            string cantidadCadena = String.Empty;

            // When neither percentage is positive, no adjustment is sent.
            if (descuento > 0 || recargo > 0)
            {
                // Command "3" is always sent before the adjustment; its result is overwritten by
                // the adjustment send.
                lcadena = "3";

                port_status = Mi_Enlace.SendCmd(lcadena);

                // The two percentages are netted. For example, descuento 10 and recargo 3 give
                // "p-" with 7. Equal values take the else branch and send "p-0000".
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

                // Same two-plus-two digit truncated encoding as the item discount: 7 gives "0700",
                // and 2.345 gives "0234".
                cantEntero = (int)Decimal.Truncate(recargo);
                cantDecimal = (int)Decimal.Truncate((recargo - cantEntero) * 100);

                cantidadCadena = String.Format("{0:00}", cantEntero);
                cantidadCadena += String.Format("{0:00}", cantDecimal);

                string ldescuento = "0000";
                recargo = recargo * 100;
                ldescuento = recargo.ToString();
                ldescuento = "0000" + ldescuento;

                lcadena += cantidadCadena;

                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            // Equals is case-sensitive and ordinal, so only this exact marker prints the two
            // footer lines.
            if (MensajeFooter.Equals("DECRETO3085"))
            {
                //Imprimo, se agregará el mensaje de ser necesario
                lcadena = "i00SE APLICARA REBAJA DEL I.V.A.";
                port_status = Mi_Enlace.SendCmd(lcadena);
                lcadena = "i01SEGUN DECRETO 3.085/G.0.41.239";
                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            // If nothing was sent here, this returns whatever port_status an earlier call left.
            return port_status;
        }

        #endregion

        #region Formas de Pago

        /// <summary>
        /// Amounts are converted to strings with the current culture and parsed back with
        /// decimal.Parse in CierreFacturaFinalS, so both steps use the same culture.
        /// </summary>
        public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<string, decimal> formPago)
        {
            Dictionary<string, string> formPagoAux = new Dictionary<string, string>();

            foreach (var pago in formPago)
                formPagoAux.Add(pago.Key, pago.Value.ToString());

            return this.CierreFacturaFinalS(tipo, telef, direc, vendedor, turno, num_fac, caja, sucursal, cajero, totalItems, vuelto, totalPag, formPagoAux);
        }

        /// <summary>
        /// Sends one payment command for each of the codes "02", "05" and "09" that has a positive
        /// amount, then the closing command. The first rejected command throws and stops the
        /// sequence.
        /// </summary>
        private int CierreFacturaFinalS(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<string, string> formPago)
        {
            string codFormaPago2 = String.Empty;
            // Amount decimals default to 2, and the FLAG1 key overrides this as it does for item
            // prices.
            int dec = 2;
            int multiplicador = 1;
            // The payment amount field is 12 characters wide, decimals included.
            int pParteEntera = 12;
            int pParteDecimal = 0;
            Int64 pParteEnteraInt = 0;
            string forma_pago = "01";
            StringBuilder pParteEnteraS = new StringBuilder("");
            StringBuilder pParteDecimalS = new StringBuilder("");
            StringBuilder pCantDecimal = new StringBuilder("");
            StringBuilder codFormaPagoS = new StringBuilder("");

            // A null dictionary skips every payment line, and only the closing command is sent.
            if (formPago != null)
            {
                if (formPago.ContainsKey("FLAG1"))
                    dec = Convert.ToInt32(formPago["FLAG1"].ToString());

                multiplicador = int.Parse("1" + "".PadRight(dec, '0'));

                // Only these three codes are checked, always in the order 02, 05, 09. Any other
                // key except FLAG1 is ignored.
                for (int i = 0; i < 3; i++)
                {
                    switch (i)
                    {
                        case 0:
                            forma_pago = "02";
                            break;

                        case 1:
                            forma_pago = "05";
                            break;

                        case 2:
                            forma_pago = "09";
                            break;
                    }

                    // decimal.Parse throws FormatException on non-numeric text. Zero and negative
                    // amounts are skipped silently.
                    if (formPago.ContainsKey(forma_pago) && formPago[forma_pago] != null && decimal.Parse(formPago[forma_pago]) > 0)
                    {
                        // The integer and fractional parts are split as in RenglonesFactura. For
                        // 250.5 with dec 2, this gives 250 and 50.
                        pParteEnteraInt = (Int64)Decimal.Truncate(decimal.Parse(formPago[forma_pago]));
                        pParteDecimal = (int)Decimal.Truncate((decimal.Parse(formPago[forma_pago]) - pParteEnteraInt) * multiplicador);

                        // The pad width is 12-(3+2)=7 for 250.5, giving "0000000250". The value
                        // 0.07 yields "07" through the fraction padding below.
                        pParteEnteraS.Append("".PadLeft(pParteEntera - (Convert.ToString(pParteEnteraInt).Trim().Length + dec), '0'));
                        pParteEnteraS.Append(Convert.ToString(pParteEnteraInt).Trim());

                        if (dec == 0)
                        {
                            pCantDecimal.Append("");
                        }
                        else
                        {
                            if (pParteDecimal == 0)
                            {
                                pCantDecimal.Append("".PadRight(dec, '0'));
                            }
                            else
                            {
                                pCantDecimal.Append("".PadLeft(dec - Convert.ToString(pParteDecimal).Trim().Length, '0'));
                                pCantDecimal.Append(Convert.ToString(pParteDecimal).Trim());
                            }
                        }

                        pParteDecimalS.Append(pCantDecimal);
                        // For 250.5 this gives "000000025050", and the command for code 05 is
                        // "205000000025050".
                        codFormaPagoS.Append(pParteEnteraS).Append(pParteDecimalS);

                        // A rejected payment throws at once; payment lines already accepted by the
                        // printer stay sent.
                        port_status = Mi_Enlace.SendCmd("2" + forma_pago + codFormaPagoS);
                        if (!port_status)
                            throw new Exception(this.ObtenerError());
                    }

                    // The builders are emptied on each pass, including passes with no payment, so
                    // one code's digits never carry into the next command.
                    pParteEnteraS.Length = 0;
                    pParteEnteraS.Capacity = 0;
                    pParteDecimalS.Length = 0;
                    pParteDecimalS.Capacity = 0;
                    pCantDecimal.Length = 0;
                    pCantDecimal.Capacity = 0;
                    codFormaPagoS.Length = 0;
                    codFormaPagoS.Capacity = 0;
                }
            }

            // The closing command is sent even when no payment line was sent. The method returns 1
            // when the printer accepts it.
            port_status = Mi_Enlace.SendCmd("101");
            if (!port_status)
                throw new Exception(this.ObtenerError());

            // Always 1 on success, because every failure path throws.
            return 1;
        }
        #endregion

        /// <summary>
        /// Método que Cierra el Documento Fiscal
        /// </summary>
        /// <param name="tipo">Tipo de Documento</param>
        /// <param name="telef">Teléfono del Vendedor</param>
        /// <param name="direc">Dirección del Vendedor</param>
        /// <param name="vendedor">Vendedor</param>
        /// <param name="turno">Turno de Atención</param>
        /// <param name="num_fac">Número de Factura</param>
        /// <param name="caja">Caja</param>
        /// <param name="sucursal">Sucursal</param>
        /// <param name="cajero">Cajero</param>
        /// <param name="totalItems">Total de Items</param>
        /// <returns>True o False</returns>
        public override bool CierreDevolucion(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto)
        {
            // Returns true when the printer accepts the closing payment; otherwise throws with the
            // printer's decoded state and error.
            lcadena = "3";
            // Command "3" goes first; its result is overwritten by the next send, so only the
            // second command's acceptance is checked.
            port_status = Mi_Enlace.SendCmd(lcadena);
            lcadena = "f01000000000000";
            port_status = Mi_Enlace.SendCmd(lcadena);
            if (!port_status)
                throw new Exception(this.ObtenerError());

            return true;
        }

        /// <summary>
        /// Returns string.Empty for any input; the argument is never read.
        /// </summary>
        public string quita(string cadena)
        {
            return string.Empty;
        }

        public override string Modelo2()
        {
            // Sends a fixed command and returns the bool result as text, "True" or "False", rather
            // than a model name.
            lcadena = "201000000003000";
            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status.ToString();
        }

        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol)
        {
            Mi_Enlace.CloseFpctrl();
            Mi_Enlace.OpenFpctrl(this.PuertoImpresora);

            if (!direccion.ToLower().Contains("<custom>"))
            {
                lcadena = "i01Cliente: " + cliente;
                port_status = Mi_Enlace.SendCmd(lcadena);

                lcadena = "i02C.I./R.I.F. : " + rif;
                port_status = Mi_Enlace.SendCmd(lcadena);

                lcadena = "i03Dirc: " + direccion;
                port_status = Mi_Enlace.SendCmd(lcadena);

                lcadena = "i05Tlf: " + telefono;
                port_status = Mi_Enlace.SendCmd(lcadena);

                // Serial and invoice number are trimmed, so padding spaces do not reach the
                // printed line.
                lcadena = "i07Serial: " + serial.Trim() + " Fact: " + Nfact_profit.Trim();
                port_status = Mi_Enlace.SendCmd(lcadena);

                // The first 10 characters of fechafact are split from the rest by one space.
                // fechafact must be at least 10 characters long, or Substring throws
                // ArgumentOutOfRangeException.
                lcadena = "i08Fecha/Hora: " + fechafact.Substring(0, 10) + " " + fechafact.Substring(10, fechafact.Length - 10) + " Dev: " + Ndevol.Trim();
                port_status = Mi_Enlace.SendCmd(lcadena);
            }
            else
            {
                // The XML root must be a lowercase "custom" element; lines come from I100, or from
                // I101 when I100 has none, numbered from "i01".
                XDocument xDoc = XDocument.Parse(direccion);
                int contador = 1;

                IEnumerable<XElement> xIngre100 = xDoc.Element("custom").Descendants("I100").Descendants("linea");

                if (xIngre100.Count() == 0)
                    xIngre100 = xDoc.Element("custom").Descendants("I101").Descendants("linea");

                foreach (XElement Linea100 in xIngre100)
                {
                    lcadena = "i" + contador.ToString("0#") + Linea100.Value;
                    port_status = Mi_Enlace.SendCmd(lcadena);
                    contador++;
                }
            }

            // Returns the last header line's result without throwing; with no lines sent, this is
            // the previous call's value.
            return port_status;
        }

        /// <summary>
        /// Accepts the extended parameters but sends nothing and always returns true.
        /// </summary>
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol, string tipo, string ncf, string ncf_afec, string exonerado, string Nfac_afec)
        {
            return true;
        }

        /// <summary>
        /// Builds return items with the same price, quantity and description encoding as
        /// RenglonesFactura; only the rate prefixes "d0" to "d3" differ.
        /// </summary>
        public override bool RenglonesDevolucion(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, Dictionary<string, string> ComandoAux)
        {
            string lcantidad = "00000000";
            string lprecio = "0000000000";
            decimal ltotal = 0;
            double ldescuento = 0;
            string ldec = "0000";
            decimal pDecimalInt;
            int cantEntero = 0;
            int cantDecimal = 0;
            string cantidadCadena = String.Empty;

            int dec = 2;
            int multiplicador = 1;
            int parteEntPrecio = 10;
            int parteDecPrecio = 0;
            long pParteEnteraLong = 0;
            string precioFinal = String.Empty;
            StringBuilder pParteEntera = new StringBuilder("");
            StringBuilder pParteDecimal = new StringBuilder("");
            StringBuilder pCantDecimal = new StringBuilder("");

            // With any ComandoAux entry, tasa is ignored, and a missing TASA key falls back to
            // "d0".
            if (ComandoAux.Count > 0)
            {
                if (ComandoAux.ContainsKey("TASA"))
                    lcadena = ComandoAux["TASA"].ToString();
                else
                    lcadena = "d0";

                if (ComandoAux.ContainsKey("FLAG1"))
                    dec = Convert.ToInt32(ComandoAux["FLAG1"].ToString());
            }
            else
            {
                // Numeric rates 12 or 16 give "d1", 8 gives "d2", 22 gives "d3", and any other
                // number gives "d0".
                if (Decimal.TryParse(tasa, out pDecimalInt))
                {
                    if (pDecimalInt == 12 || pDecimalInt == 16)
                        lcadena = "d1";        /*12%*/
                    else
                    {
                        if (pDecimalInt == 8)
                            lcadena = "d2";    /*8%*/
                        else if (pDecimalInt == 22)
                            lcadena = "d3";    /*22%*/
                        else
                            lcadena = "d0";    /*Exento*/
                    }
                }
                else
                {
                    // Non-numeric input passes through only if it is already "d1", "d2" or "d3";
                    // other text becomes "d0".
                    if (tasa.Trim() == "d1" || tasa.Trim() == "d2" || tasa.Trim() == "d3")
                    {
                        lcadena = tasa.Trim();
                    }
                    else
                    {
                        lcadena = "d0";
                    }
                }
            }

            // Quantity is five integer digits plus three truncated decimals, so 2.5 becomes
            // "00002500".
            cantEntero = (int)Decimal.Truncate(cantidad);
            cantDecimal = (int)Decimal.Truncate((cantidad - cantEntero) * 1000);
            cantidadCadena = String.Format("{0:00000}", cantEntero);
            cantidadCadena += String.Format("{0:000}", cantDecimal);

            multiplicador = int.Parse("1" + "".PadRight(dec, '0'));
            pParteEnteraLong = (long)Decimal.Truncate(precio);
            parteDecPrecio = (int)Decimal.Truncate((precio - pParteEnteraLong) * multiplicador);

            // The price is padded to 10 characters in total. An integer part longer than 10-dec
            // digits makes PadLeft throw ArgumentOutOfRangeException.
            pParteEntera.Append("".PadLeft(parteEntPrecio - (Convert.ToString(pParteEnteraLong).Trim().Length + dec), '0'));
            pParteEntera.Append(Convert.ToString(pParteEnteraLong).Trim());

            if (dec == 0)
            {
                pCantDecimal.Append("");
            }
            else
            {
                if (parteDecPrecio == 0)
                {
                    pCantDecimal.Append("".PadRight(dec, '0'));
                }
                else
                {
                    pCantDecimal.Append("".PadLeft(dec - Convert.ToString(parteDecPrecio).Trim().Length, '0'));
                    pCantDecimal.Append(Convert.ToString(parteDecPrecio).Trim());
                }
            }

            pParteDecimal.Append(pCantDecimal);

            precioFinal = (pParteEntera.ToString() + pParteDecimal.ToString());

            ltotal = cantidad * 1000;
            lcantidad += ltotal.ToString();
            lprecio += ldescuento.ToString();

            descripcion = descripcion.Trim().PadRight(37, ' ');

            // For rate 12, price 15.75 and quantity 2.5, the command starts
            // "d1000000157500002500", followed by the 36-character description.
            lcadena = lcadena + precioFinal + cantidadCadena +
             (descripcion.Length > 36 ? descripcion.Substring(0, 36) : descripcion);

            port_status = Mi_Enlace.SendCmd(lcadena);

            // The per-item discount uses the same "p-" encoding as sales; when it is sent, its
            // result replaces the item command's result.
            if (descuento > 0)
            {
                cantEntero = (int)Decimal.Truncate(descuento);
                cantDecimal = (int)Decimal.Truncate((descuento - cantEntero) * 100);
                cantidadCadena = String.Format("{0:00}", cantEntero);
                cantidadCadena += String.Format("{0:00}", cantDecimal);
                descuento = descuento * 100;
                ldec = descuento.ToString();
                ldec = "0000" + ldec;
                lcadena = "p-";
                lcadena += cantidadCadena;

                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            return port_status;
        }


        /// <summary>
        /// Método que permite devolver un Renglón
        /// </summary>
        /// <param name="tasa">Tasa de I.V.A. correspondiente al Artículo.
        /// 0=Tasa: 0.00
        /// 1=Sobretasa: 0.00
        /// 2=Tasa/Sobretasa: 0.00
        /// 3=Tasa: 12.00
        /// 4=Sobretasa: 0.00
        /// 5=Tasa/Sobretasa: 12.00
        /// 6=Tasa: 12.00
        /// 7=Sobretasa: 8.00
        /// 8=Tasa/Sobretasa: 15.00
        /// </param>
        /// <param name="cantidad">Cantidad de Artículo</param>
        /// <param name="precio">Precio de Artículo</param>
        /// <param name="descripcion">Descripción del Artículo</param>
        /// <param name="codigo">Código del Artículo</param>
        /// <param name="descuento">Porcentaje de Descuento del Artículo</param>
        /// <returns></returns>
        public override bool DevuelveRenglon(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento)
        {
            string lcantidad = "00000000";
            string lprecio = "0000000000";
            decimal ltotal = 0;
            double ldescuento = 0;
            string ldec = "0000";
            int cantEntero = 0;
            int cantDecimal = 0;
            string cantidadCadena = String.Empty;
            string precioCadena = String.Empty;

            // Must start empty because the exempt branch appends to lcadena instead of assigning
            // it.
            lcadena = string.Empty;

            // Convert.ToDecimal throws FormatException on non-numeric rates. Unlike the TryParse
            // used in RenglonesFactura, prefix characters are not accepted here.
            var pDecimalDev = Convert.ToDecimal(tasa);

            // 12 or 16 map to "¡", 8 to "¢", 22 to "£", and any other number to the character
            // whose code is hexadecimal A0.
            if (pDecimalDev == 12 || pDecimalDev == 16)
                lcadena = "¡";             /*12%*/
            else if (pDecimalDev == 8)
                lcadena = "¢";           /*8%*/
            else if (pDecimalDev == 22)
                lcadena = "£";            /*22%*/
            else
                lcadena += (char)Convert.ToInt32("A0", 16);                /*Exento sin cargo*/

            // A negative quantity is flipped to positive, so -3 and 3 produce the same command.
            if (cantidad < 0)
                cantidad = cantidad * (-1);

            cantEntero = (int)Decimal.Truncate(cantidad);
            cantDecimal = (int)Decimal.Truncate((cantidad - cantEntero) * 1000);
            cantidadCadena = String.Format("{0:00000}", cantEntero);
            cantidadCadena += String.Format("{0:000}", cantDecimal);

            // Price decimals are fixed at two here, with no FLAG1 override. For 15.75 this gives
            // "00000015" + "75".
            cantEntero = (int)Decimal.Truncate(precio);
            cantDecimal = (int)Decimal.Truncate((precio - cantEntero) * 100);
            precioCadena = String.Format("{0:00000000}", cantEntero);
            precioCadena += String.Format("{0:00}", cantDecimal);

            ltotal = cantidad * 1000;
            lcantidad += ltotal.ToString();
            lprecio += ldescuento.ToString();

            descripcion = descripcion.Trim().PadRight(37, ' ');

            // Command layout: one rate character, 10-character price, 8-character quantity and the
            // description cut to 36 characters.
            lcadena = lcadena + precioCadena + cantidadCadena +
             (descripcion.Length > 36 ? descripcion.Substring(0, 36) : descripcion);

            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status;
        }
        /// <summary>
        /// Limpia el Buffer de la Impresora
        /// </summary>
        /// <returns>True o False</returns>
        public override bool LimpiaBuffer()
        {
            // Sends the one-letter buffer command and returns its result.
            lcadena = "e";
            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status;
        }
        /// <summary>
        /// Cancela el Documento en progreso. Solo se puede utilizar cuando aun no ha culminado la impresion del Documento Fiscal.
        /// </summary>
        /// <returns></returns>
        public override bool AnularFactura()
        {
            // Sends "7" and returns the printer's acceptance.
            lcadena = "7";
            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status;
        }
        /// <summary>
        /// Este método me indica si el modelo permite el Descuento por Artículo.
        /// </summary>
        /// <returns>True, si permite el Descuento a nivel de Artículo.</returns>
        public override bool PermiteDescRenglon()
        {
            return true;
        }
        /// <summary>
        /// Este método me indica si el modelo permite el Descuento Global.
        /// </summary>
        /// <returns>True, si permite el Descuento a nivel Global.</returns>
        public override bool PermiteDescGlobal()
        {
            return true;
        }
        /// <summary>
        /// Este método me indica si el modelo permite Devolver Artículos parciales.
        /// </summary>
        /// <returns>True, si permite Devolución por cantidad parcial del Artículo.</returns>
        public override bool CapacidadDevuelveRparcial()
        {
            // Reports that partial-quantity returns are not supported by this model.
            return false;
        }
        /// <summary>
        /// Este método abre un Documento No Fiscal.
        /// </summary>
        /// <returns>True 
        /// False</returns>
        public override bool AbreDocumentoNOFiscal()
        {
            // Opens the non-fiscal document by sending a "800" text line with a fixed caption.
            lcadena = "800Documento No Fiscal";
            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status;
        }
        /// <summary>
        /// Este método renglones de las lineas de un Documento No Fiscal.
        /// </summary>
        /// <param name="linea">Linea a Imprimir en el Documento.</param>
        /// <returns>True 
        /// False</returns>
        public override bool RenglonDocumentoNOFiscal(string linea)
        {
            // Each non-fiscal line is the caller's text behind the "800" prefix, with no length
            // limit applied here.
            lcadena = "800" + linea;
            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status;
        }
        /// <summary>
        /// Este método Cierra un Documento No Fiscal.
        /// </summary>
        /// <param name="linea">Linea a Imprimir en el Documento.</param>
        /// <returns>True 
        /// False</returns>
        public override bool CierreDocumentoNOFiscal(string linea)
        {
            // The closing line uses the "810" prefix with the caller's text.
            lcadena = "810" + linea;
            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status;
        }
        /// <summary>
        /// Este método devuelve el último número de Reporte Z de la impresora.
        /// </summary>
        /// <returns>Número del último Reporte Z</returns>
        public override string UltimoZ()
        {
            // The report is written to "nombre.txt", which is relative to the process's current
            // directory. A failed upload throws the decoded printer status.
            port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            if (!port_status)
                throw new Exception(this.ObtenerError());

            StreamReader vi_Sr = new StreamReader("nombre.txt");
            string vl_Cadena = null;

            // Every "S" character is removed from the first line before slicing, so the offset
            // below counts positions in the stripped text. An empty file makes ReadLine return
            // null, and Replace then throws.
            vl_Cadena = vi_Sr.ReadLine().Replace("S", "");
            vi_Sr.Close();

            // Returns the 4 characters at index 46 of the stripped line.
            return vl_Cadena.Substring(46, 4);
        }
        /// <summary>
        /// Este método devuelve el último número de Factura.
        /// </summary>
        /// <returns>Número de la última Factura</returns>
        public override string UltimaFactura()
        {
            port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            if (!port_status)
                throw new Exception(this.ObtenerError());

            StreamReader vi_Sr = new StreamReader("nombre.txt");
            string vl_Cadena = null;

            vl_Cadena = vi_Sr.ReadLine().Replace("S", "");
            vi_Sr.Close();

            // Returns the 8 characters at index 20 of the stripped line.
            return vl_Cadena.Substring(20, 8);
        }
        /// <summary>
        /// Este método devuelve el último Nota de Crédito.
        /// </summary>
        /// <returns>Número de la última Nota de Crédito</returns>
        public override string UltimaNC()
        {
            port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            if (!port_status)
                throw new Exception(this.ObtenerError());

            StreamReader vi_Sr = new StreamReader("nombre.txt");
            string vl_Cadena = null;

            // Unlike the other query methods, this reads the raw line; the offset below counts
            // positions before any "S" is removed.
            vl_Cadena = vi_Sr.ReadLine();
            vi_Sr.Close();

            // Takes 8 raw characters at index 87, and only then removes "S" characters from that
            // slice.
            return vl_Cadena.Substring(87, 8).Replace("S", "");
        }
        /// <summary>
        /// Este método devuelve el Serial de la Impresora Fiscal.
        /// </summary>
        /// <returns>Serial de la Impresora</returns>
        public override string SerialImpre()
        {
            port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            if (!port_status)
                throw new Exception(this.ObtenerError());

            StreamReader vi_Sr = new StreamReader("nombre.txt");
            string vl_Cadena = null;

            vl_Cadena = vi_Sr.ReadLine().Replace("S", "");
            vi_Sr.Close();

            // Returns the 10 characters at index 65 of the stripped line.
            return vl_Cadena.Substring(65, 10);
        }
        /// <summary>
        /// Este método me indica si la conexión con la impresora se logró con éxito
        /// </summary>
        /// <returns>True 
        /// False</returns>
        public override bool ProbarConexion()
        {
            // Reopens the link on the configured port and returns the printer check result.
            try
            {
                Mi_Enlace.CloseFpctrl();
                Mi_Enlace.OpenFpctrl(this.PuertoImpresora);

                return Mi_Enlace.CheckFprinter();
            }
            catch (ObjectDisposedException)
            {
                // Only ObjectDisposedException is turned into false; any other exception from the
                // link reaches the caller.
                return false;
            }
        }

        /// <summary>
        /// Returns the first iLongitud characters, or string.Empty when iLongitud exceeds the
        /// length. For example, "ABCDE" with 3 gives "ABC", with 6 gives "", and with 0 or a
        /// negative value gives "".
        /// </summary>
        public string FuncionLeft(string sCadena, int iLongitud)
        {
            string sResultado = string.Empty;

            if (iLongitud > (sCadena.Length))
            {
                return string.Empty;
            }
            else
            {
                for (int i = 0; i < iLongitud; i++)
                {
                    sResultado += sCadena[i].ToString();
                }

                return sResultado;
            }
        }

        /// <summary>
        /// Método que me indica si la Impresora Permite el Recargo Global a la Factura en curso.
        /// </summary>
        /// <returns></returns>
        public override bool PermiteRecargoGlobal()
        {
            return true;
        }

        /// <summary>
        /// Método que permite abrir la Gaveta de Dinero
        /// </summary>
        /// <returns></returns>
        public override bool AbrirGaveta()
        {
            // Returns the send result directly without updating port_status, but lcadena is
            // overwritten.
            lcadena = "w";                              //No Fiscal
            return Mi_Enlace.SendCmd(lcadena);
        }

        /// <summary>
        /// Metodo para los comentarios iniciales de la factura
        /// </summary>
        /// <param name="linea">Linea de comentario a imprimir</param>
        /// <returns></returns>
        public override bool RenglonesComentario(string linea)
        {
            // The send result is stored in port_status, but the method returns true either way.
            port_status = Mi_Enlace.SendCmd("@" + linea);

            return true;
        }

        /// <summary>
        /// Metodo para saber si la impresora tiene la capacidad de imprimir comentarios al inicio del documento fiscal.
        /// </summary>
        /// <returns></returns>
        public override bool ManejaComentario()
        {
            return true;
        }

        public override void imprimeComentarioFinal(string comentario, string vendedor, string turno, string num_fac, string caja, string sucursal, string supervisor, string items)
        {
            throw new NotImplementedException();
        }

        public override bool ManejaComentarioFinal()
        {
            // Reports that this model has no closing-comment support.
            return false;
        }

        /// <summary>
        /// Método que me permite hacer un descuento en porcentaje en el Cierre de la Devolución.
        /// </summary>
        /// <param name="descuento">Porcentaje de Descuento</param>
        /// <param name="recargo">Porcentaje de Recargo</param>
        /// <param name="montoDescuento">Monto de Descuento</param>
        /// <param name="montoRecargo">Monto de Recargo</param>
        /// <returns></returns>
        public override bool CierreDevolucionParcial(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo)
        {
            // Same netting and "p+"/"p-" encoding as CierreFacturaParcialInterno, without the
            // footer option. With both values at or below zero nothing is sent, and the returned
            // port_status is left over from earlier.
            int cantEntero = 0;
            int cantDecimal = 0;
            string cantidadCadena = String.Empty;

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

                cantEntero = (int)Decimal.Truncate(recargo);
                cantDecimal = (int)Decimal.Truncate((recargo - cantEntero) * 100);

                cantidadCadena = String.Format("{0:00}", cantEntero);
                cantidadCadena += String.Format("{0:00}", cantDecimal);

                string ldescuento = "0000";
                recargo = recargo * 100;
                ldescuento = recargo.ToString();
                ldescuento = "0000" + ldescuento;

                lcadena += cantidadCadena;

                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            return port_status;
        }
        /// <summary>
        /// Método que devuelve la descripción del estado y del error de la impresora
        /// </summary>
        /// <returns></returns>
        private string ObtenerError()
        {
            // Maps the two-character status code to its description.
            Dictionary<string, string> mapaResultado = new Dictionary<string, string>()
            { 
                {"00", "Status Desconocido"},
                {"01", "En Modo Prueba y en Espera"},
                {"02", "En Modo Prueba y Emisión de Documentos Fiscales"},
                {"03", "En Modo Prueba y Emisión de Documentos No Fiscales"},
                {"04", "En Modo Fiscal y en Espera"},
                {"05", "En Modo Fiscal y Emisión de Documentos Fiscales"},
                {"06", "En Modo Fiscal y Emisión de Documentos No Fiscales"},
                {"07", "En Modo Fiscal y Cercana Carga Completa De La Memoria Fiscal Y en Espera"},
                {"08", "En Modo Fiscal y Cercana Carga Completa De La Memoria Fiscal Y en Emisión de Documentos Fiscales"},
                {"09", "En Modo Fiscal y Cercana Carga Completa De La Memoria Fiscal Y en Emisión de Documentos No Fiscales"},
                {"10", "En Modo Fiscal y Carga Completa De La Memoria Fiscal Y en Espera"},
                {"11", "En Modo Fiscal y Carga Completa De La Memoria Fiscal Y en Emisión de Documentos Fiscales"},
                {"12", "En Modo Fiscal y Carga Completa De La Memoria Fiscal Y en Emisión de Documentos No Fiscales"}
            };

            // Maps the trimmed error code to its description. It includes "00", which the map in
            // ErrorEstatus leaves out.
            Dictionary<string, string> mapaError = new Dictionary<string, string>() 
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

            // Refreshes Status_Error on the link before it is read.
            Mi_Enlace.ReadFpStatus();
            string pStatusError = Mi_Enlace.Status_Error.Trim();

            // Status is the first two characters; error is up to five characters from index 2,
            // trimmed so that padded codes such as "84" match the keys. The trimmed status text
            // must be at least 7 characters long, or Substring throws.
            string pStatus = pStatusError.Substring(0, 2);
            string pError = pStatusError.Substring(2, 5).Trim();

            string pStatusDesc = string.Empty;
            // For an unknown code, TryGetValue sets the description to null, and the concatenation
            // below prints it as nothing.
            mapaResultado.TryGetValue(pStatus, out pStatusDesc);

            string pErrorDesc = string.Empty;
            mapaError.TryGetValue(pError, out pErrorDesc);

            // Output layout: "Estado: ", the code and its description, then "Error: ", the code
            // and its description.
            return "Estado: " + pStatus + ".  " + pStatusDesc + ".  Error: " + pError + ".   " + pErrorDesc;
        }
        /// <summary>
        /// Método que me reporta si la Impresora está Fallando. Mensaje de Estado de la Impresora.
        /// </summary>
        /// <returns>True=Estatus OK (No Error).						 
        /// False=Error la Impresora Necesita Reinicio
        ///       Presenta un Error Técnico
        ///       No ha Realizado las Funciones Deseadas.
        /// </returns>
        public override bool ErrorEstatus()
        {
            // "00" is absent from this map, so a zero error code never throws here.
            Dictionary<string, string> mapaError = new Dictionary<string, string>()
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

            // After the refresh, Status_Error is split on single spaces and the third piece is
            // looked up. The text needs at least two spaces, because consecutive spaces produce
            // empty pieces that also count. A listed code throws ErrorStatusException carrying its
            // description.
            Mi_Enlace.ReadFpStatus();

            // 00 0  => se lee en formato
            if (mapaError.Keys.Count(a => a == Mi_Enlace.Status_Error.Split(' ')[2]) > 0)
                throw new ErrorStatusException(mapaError[Mi_Enlace.Status_Error.Split(' ')[2]]);

            // Reached only when the third piece is not one of the listed error codes.
            return true;
        }

        public override short TipoComentarioRenglon()
        {
            // Fixed comment-line type for this model.
            return 1;
        }

        /// <summary>
        /// Reimpreme una factura en papel
        /// </summary>
        /// <param name="sNumeroFiscal">Número fiscal de la factura a imprimir, este FORMATO 0000000 ^$0000001520130401</param>
        /// <returns>True o False</returns>
        public override bool ReimprimirFactura(string sNumeroFiscal)
        {
            // Keeps the 7 characters from index 1. For example, "X1234567" gives "1234567"; the
            // input must be at least 8 characters long.
            sNumeroFiscal = sNumeroFiscal.Substring(1, 7);
            // The same seven-character number is written twice after "RF".
            lcadena = "RF" + sNumeroFiscal + sNumeroFiscal;
            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status;

        }// FIN ReimprimirFactura(string sNumeroFiscal)
        /// <summary>
        /// Reimpreme una nota de credito en papel
        /// </summary>
        /// <param name="sNumeroFiscal">Número fiscal de la nota de credito a imprimir, este FORMATO 0000000 ^$0000001520130401</param>
        /// <returns></returns>
        public override bool ReimprimirNotaDeCredito(string sNumeroFiscal)
        {
            // Same slicing as ReimprimirFactura; the number is repeated twice after "RC".
            sNumeroFiscal = sNumeroFiscal.Substring(1, 7);
            lcadena = "RC" + sNumeroFiscal + sNumeroFiscal;
            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status;

        }
        /// <summary>
        /// Determina si el equipo maneja la reimpresión de facturas
        /// </summary>
        /// <returns></returns>
        public override bool ReimprimeFactura()
        {
            return true;
        }
        /// <summary>
        /// Determina si el equipo maneja la reimpresión de notas de credito
        /// </summary>
        /// <returns></returns>
        public override bool ReimprimeNotaDeCredito()
        {
            return true;
        }

        /// <summary>
        /// Determina si el equipo maneja descuento de 100 % por renglón
        /// </summary>
        /// <returns></returns>
        public override bool Permite100x100DescRenglon()
        {
            return true;
        }

        public override int DecimalesCantidad()
        {
            // Three quantity decimals, matching the three-digit fraction that the item methods
            // build by multiplying by 1000.
            return 3;
        }

        public override string ModoImpre()
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Devuelve el total de la factura en curso.
        /// </summary>
        /// <returns></returns>
        public override string TotalFactEnCurso()
        {
            // Returns an empty string without asking the printer.
            return "";
        }

    } // FIN class TFHKA350Star

}
