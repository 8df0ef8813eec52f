/*
 * Drives a serial fiscal printer through the shared Tfhka link by building plain-text command
 * strings and sending each one with SendCmd. Invoice and credit-note headers first close and
 * reopen the port, then send customer lines taken either from fixed fields or from a <custom> XML
 * block passed in the address. Item methods encode a tax code, price, quantity and a 36-character
 * description into one command, and closing methods send subtotal adjustments and totals. The
 * fields lcadena and port_status are overwritten on every call, so the returned status is that of
 * the latest command sent. Reading methods have the printer write a status report to nombre.txt
 * and then cut fixed-position fields out of its first line.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using TFHKADIR;
using System.IO;

namespace Impresora
{
    public class TFHKA350StarPan : Impresora
    {
        /// <summary>
        /// Port name used by OpenFpctrl each time a header or connection test reopens the link.
        /// </summary>
        private string puertoImpresora;
        /// <summary>
        /// Last command string built; every sending method overwrites it before calling SendCmd.
        /// </summary>
        public string lcadena;
        /// <summary>
        /// Used only by CierreFacturaFinal for the 10-digit integer part of the total.
        /// </summary>
        public string lcadena2;
        /// <summary>
        /// Used only by CierreFacturaFinal for the two-digit fractional part of the total.
        /// </summary>
        public string lcadena3;
        /// <summary>
        /// Result of the latest SendCmd or upload; most methods return it, so when a method sends
        /// nothing it returns whatever an earlier call left here.
        /// </summary>
        public bool port_status;

        /// <summary>
        /// Static, so all instances share one link; each constructor replaces it, and all instances
        /// then talk through the link created last.
        /// </summary>
        public static TFHKADIR.Tfhka Mi_Enlace;

        public TFHKA350StarPan()
        {
            // The parameterless constructor defaults to COM1.
            PuertoImpresora = "COM1";
            Mi_Enlace = new TFHKADIR.Tfhka(PuertoImpresora);
        }

        public string PuertoImpresora
        {
            get { return puertoImpresora; }
            set { puertoImpresora = value; }
        }

        public TFHKA350StarPan(string Puerto)
        {
            PuertoImpresora = Puerto;
            Mi_Enlace = new TFHKADIR.Tfhka(Puerto);
        }
        public override string Modelo()
        {
            return "TFHKPANSRP350STAR";
        }
        #region Factura
        /// <summary>
        /// Abre una factura
        /// </summary>
        /// <param name="Nfact_profit">Numero factura del sistema</param>
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit)
        {
            int idx = 1;


            // The port is closed and reopened before every header, so each document starts on a
            // fresh connection.
            Mi_Enlace.CloseFpctrl();
            Mi_Enlace.OpenFpctrl(PuertoImpresora);
            // The check lowercases the address, but the XML branch looks up the element name
            // "custom" exactly as written.
            if (!direccion.ToLower().Contains("<custom>"))
            {
                // Only the result of the final SendCmd in this branch is returned; earlier
                // failures are overwritten in port_status.
                lcadena = "jR" + rif;
                port_status = Mi_Enlace.SendCmd(lcadena);
                lcadena = "jS" + cliente;
                port_status = Mi_Enlace.SendCmd(lcadena);
                // The address is split over at most two lines. A 50-character address gives
                // "j1Dir: " plus characters 0–34, then "j2" plus characters 35–49. Anything past
                // character 74 is dropped, because the second line takes at most 40 characters.
                lcadena = "j" + idx.ToString().Trim() + "Dir: " + (direccion.Length > 35 ? direccion.Substring(0, 35) : direccion);
                port_status = Mi_Enlace.SendCmd(lcadena);
                // idx numbers the following "j" lines, so the phone line is j2 when the address
                // fits on one line and j3 when it needs two.
                idx += 1;
                if (direccion.Length > 35)
                {
                    lcadena = "j" + idx.ToString().Trim() + (direccion.Length > 75 ? direccion.Substring(35, 40) : direccion.Substring(35, direccion.Length - 35));
                    port_status = Mi_Enlace.SendCmd(lcadena);
                    idx += 1;
                }

                lcadena = "j" + idx.ToString().Trim() + "Tlf: " + telefono;
                port_status = Mi_Enlace.SendCmd(lcadena);
                idx += 1;

                lcadena = "j" + idx.ToString().Trim() + "Número: " + Nfact_profit;
                port_status = Mi_Enlace.SendCmd(lcadena);
            }
            else
            {
                // The address string itself is parsed as XML. A root other than "custom" makes
                // Element return null, and the call chain then throws.
                var x = XDocument.Parse(direccion);
                int line_Imp = 1;
                int idxLineImp = 1;

                // Collects every "linea" element under any "I104" element, in document order.
                var doc = x.Element("custom").Descendants("I104").Descendants("linea");
                if (doc.Count() == 0)
                {
                    doc = x.Element("custom").Descendants("I104").Descendants("linea");
                }

                // Position in the sequence decides the command. The first linea gives the "jR"
                // line, the second the "jS" line, and each later one an "i" line. If there are no
                // linea elements, nothing is sent and port_status keeps its earlier value.
                foreach (var line in doc)
                {
                    if (line_Imp == 1)
                        lcadena = "jR" + line.Value;//rif
                    else if (line_Imp == 2)
                        lcadena = "jS" + line.Value;// nombre cliente
                    else
                    {
                        // "0#" pads the counter to two digits, so the third linea becomes "i01"
                        // and the fourth "i02".
                        lcadena = "i" + idxLineImp.ToString("0#") + line.Value;//direccion
                        idxLineImp++;
                    }

                    port_status = Mi_Enlace.SendCmd(lcadena);

                    line_Imp++;
                }
            }
            return port_status;

        }

        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string tipo, string ncf, string exonerado)
        {
            return true;
        }
        #endregion

        #region Reporte Z

        /// <summary>
        /// Imprime Reporte Z
        /// </summary>
        public override bool ReporteZ()
        {
            // Sends the fixed command "I0Z" and returns its send result.
            port_status = Mi_Enlace.SendCmd("I0Z");
            return port_status;
        }
        #endregion

        #region Reporte X

        public override bool ReporteX()
        {
            // Sends the fixed command "I0X" and returns its send result.
            port_status = Mi_Enlace.SendCmd("I0X");
            return port_status;
        }
        #endregion

        #region Renglon Factura

        /// <summary>
        /// Imprime en el detalle de la factura
        /// </summary>
        public override bool RenglonesFactura(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, decimal montoDescuento, Dictionary<string, string> ComandoAux)
        {
            int iParteEntera = 0;
            int iParteDecimal = 0;

            string sParteEntera = String.Empty;
            string sParteDecimal = String.Empty;
            // Any non-empty ComandoAux must contain the key "TASA", otherwise the indexer throws
            // KeyNotFoundException; its value replaces the tax-code mapping entirely.
            if (ComandoAux.Count > 0)
            {
                this.lcadena = ComandoAux["TASA"].ToString();
            }
            else
            {
                decimal tasaRecibida;
                // Numeric rates 7, 10 and 15 map to "!", "\"" and "#". Any other number maps to a
                // space. A non-numeric value passes through only if it is already one of those
                // three symbols; anything else also becomes a space.
                if (Decimal.TryParse(tasa, out tasaRecibida))
                {
                    if (tasaRecibida == 7) this.lcadena = "!";
                    else if (tasaRecibida == 10) this.lcadena = "\"";
                    else if (tasaRecibida == 15) this.lcadena = "#";
                    else this.lcadena = " ";
                }
                else if (tasa.Trim() == "!" || tasa.Trim() == "\"" || tasa.Trim() == "#")
                {
                    this.lcadena = tasa.Trim();
                }
                else
                {
                    this.lcadena = " ";
                }
            }

            // The quantity becomes 5 integer digits plus 3 fractional digits, truncated rather
            // than rounded. For example, 2.5 gives 2 and 500, so "00002500", and 1.2345 gives
            // "00001234". Integer parts wider than the pattern widen the field, because custom
            // numeric formats never cut digits.
            iParteEntera = (int)Decimal.Truncate(cantidad);
            iParteDecimal = (int)Decimal.Truncate(((cantidad - iParteEntera) * 1000));
            sParteEntera = String.Format("{0:00000}", iParteEntera);
            sParteEntera += String.Format("{0:000}", iParteDecimal);


            // The price becomes 8 integer digits plus 2 truncated fractional digits. For example,
            // 12.345 gives "0000001234". The price is held in sParteDecimal and the quantity in
            // sParteEntera.
            iParteEntera = (int)Decimal.Truncate(precio);
            iParteDecimal = (int)Decimal.Truncate(((precio - iParteEntera) * 100));
            sParteDecimal = String.Format("{0:00000000}", iParteEntera);
            sParteDecimal += String.Format("{0:00}", iParteDecimal);


            // Padding to 37 and cutting to 36 means the description always takes exactly 36
            // characters.
            descripcion = descripcion.Trim().PadRight(37, ' ');
            // The command is the tax code, then the 10-digit price, then the 8-digit quantity,
            // then the description. For example, rate 7, price 12.34, quantity 2.5 and "Pan" give
            // "!000000123400002500Pan" followed by 33 spaces.
            this.lcadena += sParteDecimal + sParteEntera + (descripcion.Length > 36 ? descripcion.Substring(0, 36) : descripcion);

            port_status = Mi_Enlace.SendCmd(this.lcadena);

            // An item discount is sent as a separate command right after the item. For example,
            // 12.5 gives "12" and "50", so "p-1250". The integer part is padded to two digits
            // only.
            if (descuento > 0)
            {
                iParteEntera = (int)Decimal.Truncate(descuento);
                iParteDecimal = (int)Decimal.Truncate(((descuento - iParteEntera) * 100));
                sParteEntera = String.Format("{0:00}", iParteEntera);
                sParteEntera += String.Format("{0:00}", iParteDecimal);

                this.lcadena = "p-";
                this.lcadena += sParteEntera;//descuento

                port_status = Mi_Enlace.SendCmd(this.lcadena);
            }

            return port_status;
        }
        #endregion

        #region Cierre Factura Parcial
        /// <summary>
        /// Imprime el parcial de una factura
        /// </summary>
        /// <returns>Retorna verdadero si se realizo con exito la impresiòn</returns>
        public override bool CierreFacturaParcial3085(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            // Delegates with an empty footer message, the same as CierreFacturaParcial.
            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, String.Empty);
        }

        public override bool CierreFacturaParcial(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, String.Empty);
        }

        public override bool CierreFacturaParcialInterno(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo, string MensajeFooter)
        {
            int iParteDecimal = 0;
            int iParteEntera = 0;

            string montoRecargoDescuento = String.Empty;


            // When neither value is positive, nothing is sent and the status from the previous
            // command is returned.
            if (descuento > 0 || recargo > 0)
            {
                // "3" is always sent before the adjustment command.
                this.lcadena = "3";

                port_status = Mi_Enlace.SendCmd(this.lcadena);

                // Only the net difference is sent. For example, discount 10 and surcharge 3 give
                // "p-0700", and surcharge 5 and discount 2 give "p+0300". Equal values give
                // "p-0000".
                if (recargo > descuento)
                {
                    this.lcadena = "p+";//Recargo
                    recargo = recargo - descuento;
                }
                else
                {
                    this.lcadena = "p-";//Descuento
                    recargo = descuento - recargo;
                }


                iParteEntera = (int)Decimal.Truncate(recargo);
                iParteDecimal = (int)Decimal.Truncate(((recargo - iParteEntera) * 100));
                montoRecargoDescuento = String.Format("{0:00}", iParteEntera);
                montoRecargoDescuento += String.Format("{0:00}", iParteDecimal);

                this.lcadena += montoRecargoDescuento;

                port_status = Mi_Enlace.SendCmd(this.lcadena);
            }

            return port_status;
        }
        #endregion

        #region Cierre Factura Final
        /// <summary>
        /// Imprime el total de la factura
        /// </summary>
        public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<string, decimal> formPago)
        {
            // The total is split into 10 integer digits and the last two digits of the value times
            // 100: 123.45 becomes "0000000123" + "45". A total under 0.10 has its times-100
            // string padded to two characters.
            lcadena2 = Convert.ToString((int)totalPag).PadLeft(10, '0');
            lcadena3 = Convert.ToString((int)(totalPag * 100)).PadLeft(2, '0');
            lcadena3 = lcadena3.Substring(lcadena3.Length - 2, 2);
            // For example, a total of 123.45 produces the command "201000000012345".
            this.lcadena = ("201" + lcadena2 + lcadena3);

            port_status = Mi_Enlace.SendCmd(this.lcadena);
            // This returns 1 when SendCmd reported success and 0 otherwise.
            return port_status ? 1 : 0;
        }

        /// <summary>
        /// Cierre para Nota de Credito
        /// </summary>
        public override bool CierreDevolucion(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto)
        {
            // "3" is sent before the closing command, as in the partial close.
            this.lcadena = "3";
            port_status = Mi_Enlace.SendCmd(this.lcadena);

            // The credit note is closed with an all-zero payment command, and true is returned
            // only if both commands succeeded.
            this.lcadena = "f" + "01" + "000000" + "000000";
            port_status = Mi_Enlace.SendCmd(this.lcadena) && port_status;

            return port_status;
        }
        #endregion
        /// <summary>
        /// Returns an empty string regardless of input.
        /// </summary>
        public string quita(string cadena)
        {
            return String.Empty;
        }

        public override string Modelo2()
        {
            // Sends a fixed command with the same "201" prefix that CierreFacturaFinal uses, and
            // returns the send result as "True" or "False".
            this.lcadena = "2010000000030" + "00";
            port_status = Mi_Enlace.SendCmd(this.lcadena);
            return port_status.ToString();
        }

        #region Devolucion

        /// <summary>
        /// Encabezado de Nota de Credito
        /// </summary>
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol)
        {
            int idx = 1;


            // As with invoices, the port is reopened before the credit-note header.
            Mi_Enlace.CloseFpctrl();
            Mi_Enlace.OpenFpctrl(PuertoImpresora);
            if (!direccion.ToLower().Contains("<custom>"))
            {
                lcadena = "jR" + rif;
                port_status = Mi_Enlace.SendCmd(lcadena);
                lcadena = "jS" + cliente;
                port_status = Mi_Enlace.SendCmd(lcadena);
                // Sends the serial and invoice number joined by a dash, both trimmed, on the "jF"
                // line.
                lcadena = "jF" + serial.Trim() + "-" + Nfact_profit.Trim();
                port_status = Mi_Enlace.SendCmd(lcadena);
                lcadena = "j" + idx.ToString().Trim() + "Dir: " + (direccion.Length > 35 ? direccion.Substring(0, 35) : direccion);
                port_status = Mi_Enlace.SendCmd(lcadena);
                idx += 1;
                if (direccion.Length > 35)
                {
                    lcadena = "j" + idx.ToString().Trim() + (direccion.Length > 75 ? direccion.Substring(35, 40) : direccion.Substring(35, direccion.Length - 35));
                    port_status = Mi_Enlace.SendCmd(lcadena);
                    idx += 1;
                }

                lcadena = "j" + idx.ToString().Trim() + "Tlf: " + telefono;
                port_status = Mi_Enlace.SendCmd(lcadena);
                idx += 1;

                lcadena = "j" + idx.ToString().Trim() + "Dev: " + Ndevol.Trim();
                port_status = Mi_Enlace.SendCmd(lcadena);
                idx += 1;

                // fechafact must have at least 16 characters. Characters 0–9 and 11–15 are joined
                // with a space, and the character at index 10 is dropped. Shorter input throws
                // ArgumentOutOfRangeException.
                lcadena = "j" + idx.ToString().Trim() + "Fecha/Hora: " + fechafact.Substring(0, 10) + " " + fechafact.Substring(11, 5);
                port_status = Mi_Enlace.SendCmd(lcadena);
            }
            else
            {
                var x = XDocument.Parse(direccion);
                int line_Imp = 1;
                int idxLineImp = 1;

                var doc = x.Element("custom").Descendants("I104").Descendants("linea");
                if (doc.Count() == 0)
                {
                    doc = x.Element("custom").Descendants("I104").Descendants("linea");
                }

                foreach (var line in doc)
                {
                    // The third linea fills the "jF" line, so "i" lines start from the fourth
                    // linea instead of the third, as they do for invoices.
                    if (line_Imp == 1)
                        lcadena = "jR" + line.Value;//rif
                    else if (line_Imp == 2)
                        lcadena = "jS" + line.Value;// nombre cliente
                    else if (line_Imp == 3)
                        lcadena = "jF" + line.Value;// factura afectada
                    else
                    {
                        lcadena = "i" + idxLineImp.ToString("0#") + line.Value;//direccion
                        idxLineImp++;
                    }

                    port_status = Mi_Enlace.SendCmd(lcadena);

                    line_Imp++;
                }
            }
            return port_status;

        }

        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol, string tipo, string ncf, string ncf_afec, string exonerado, string Nfac_afec)
        {
            return true;
        }

        /// <summary>
        /// Renglon para Nota de Credito
        /// </summary>
        public override bool RenglonesDevolucion(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, Dictionary<string, string> ComandoAux)
        {
            int iParteEntera = 0;
            int iParteDecimal = 0;

            string sParteEntera = String.Empty;
            string sParteDecimal = String.Empty;
            // Same rules as RenglonesFactura, including the required "TASA" key.
            if (ComandoAux.Count > 0)
            {
                this.lcadena = ComandoAux["TASA"].ToString();
            }
            else
            {
                decimal tasaRecibida;
                // Rates map to "d1", "d2" and "d3" instead of the invoice symbols. Other numbers
                // and unknown text become "d0".
                if (Decimal.TryParse(tasa, out tasaRecibida))
                {
                    if (tasaRecibida == 7) this.lcadena = "d1";
                    else if (tasaRecibida == 10) this.lcadena = "d2";
                    else if (tasaRecibida == 15) this.lcadena = "d3";
                    else this.lcadena = "d0";
                }
                else if (tasa.Trim() == "d1" || tasa.Trim() == "d2" || tasa.Trim() == "d3")
                {
                    this.lcadena = tasa.Trim();
                }
                else
                {
                    this.lcadena = "d0";
                }
            }

            // Quantity, price and description use the same widths and truncation as
            // RenglonesFactura.
            iParteEntera = (int)Decimal.Truncate(cantidad);
            iParteDecimal = (int)Decimal.Truncate(((cantidad - iParteEntera) * 1000));
            sParteEntera = String.Format("{0:00000}", iParteEntera);
            sParteEntera += String.Format("{0:000}", iParteDecimal);


            iParteEntera = (int)Decimal.Truncate(precio);
            iParteDecimal = (int)Decimal.Truncate(((precio - iParteEntera) * 100));
            sParteDecimal = String.Format("{0:00000000}", iParteEntera);
            sParteDecimal += String.Format("{0:00}", iParteDecimal);


            descripcion = descripcion.Trim().PadRight(37, ' ');
            this.lcadena += sParteDecimal + sParteEntera + (descripcion.Length > 36 ? descripcion.Substring(0, 36) : descripcion);

            port_status = Mi_Enlace.SendCmd(this.lcadena);

            // The item discount follows the item as its own "p-" command, as on invoices.
            if (descuento > 0)
            {
                iParteEntera = (int)Decimal.Truncate(descuento);
                iParteDecimal = (int)Decimal.Truncate(((descuento - iParteEntera) * 100));
                sParteEntera = String.Format("{0:00}", iParteEntera);
                sParteEntera += String.Format("{0:00}", iParteDecimal);

                this.lcadena = "p-";
                this.lcadena += sParteEntera;//descuento

                port_status = Mi_Enlace.SendCmd(this.lcadena);
            }

            return port_status;
        }

        /// <summary>
        /// Renglon para Nota de Credito parcial
        /// </summary>
        public override bool DevuelveRenglon(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento)
        {
            int iParteEntera = 0;
            int iParteDecimal = 0;
            string sParteEntera = String.Empty;
            string sParteDecimal = String.Empty;
            // lcadena is cleared first because the fallback branch below appends to it rather than
            // assigning.
            lcadena = String.Empty;

            // Convert.ToDecimal throws FormatException on non-numeric text, unlike the TryParse
            // used by the other item methods.
            decimal tasas = Convert.ToDecimal(tasa);

            // Rates 7, 10 and 15 map to "¡", "¢" and "£". Any other rate uses the character with
            // code 0xA0, parsed from the hex string.
            if (tasas == 7)
                this.lcadena = "¡";
            else if (tasas == 10)
                this.lcadena = "¢";
            else if (tasas == 15)
                this.lcadena = "£";
            else
                this.lcadena += (char)Convert.ToInt32("A0", 16);

            // Only the quantity is made positive; a negative price is encoded as given.
            if (cantidad < 0)
                cantidad *= -1;

            iParteEntera = (int)Decimal.Truncate(cantidad);
            iParteDecimal = (int)Decimal.Truncate(((cantidad - iParteEntera) * 1000));
            sParteEntera = String.Format("{0:00000}", iParteEntera);
            sParteEntera += String.Format("{0:000}", iParteDecimal);


            iParteEntera = (int)Decimal.Truncate(precio);
            iParteDecimal = (int)Decimal.Truncate(((precio - iParteEntera) * 100));
            sParteDecimal = String.Format("{0:00000000}", iParteEntera);
            sParteDecimal += String.Format("{0:00}", iParteDecimal);


            descripcion = descripcion.Trim().PadRight(37, ' ');
            this.lcadena += sParteDecimal + sParteEntera + (descripcion.Length > 36 ? descripcion.Substring(0, 36) : descripcion);

            // No discount command is sent here, even when descuento is positive.
            port_status = Mi_Enlace.SendCmd(this.lcadena);

            return port_status;
        }

        #endregion

        #region Limpia Buffer impresora

        public override bool LimpiaBuffer()
        {
            // Sends the single-character command "e".
            this.lcadena = "e";

            port_status = Mi_Enlace.SendCmd(this.lcadena);
            return port_status;
        }

        #endregion

        #region AnulaFactura

        public override bool AnularFactura()
        {
            // Sends the single-character command "7".
            this.lcadena = "7";
            port_status = Mi_Enlace.SendCmd(this.lcadena);
            return port_status;
        }

        #endregion

        #region Caracteristicas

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


        public override bool AbreDocumentoNOFiscal()
        {
            // Opens the non-fiscal document by sending its title as the first "800" line.
            this.lcadena = "800Documento No Fiscal";
            port_status = Mi_Enlace.SendCmd(this.lcadena);
            return port_status;
        }

        public override bool RenglonDocumentoNOFiscal(string linea)
        {
            // Each body line is sent with the same "800" prefix used when opening.
            this.lcadena = "800" + linea;
            port_status = Mi_Enlace.SendCmd(this.lcadena);
            return port_status;
        }

        public override bool CierreDocumentoNOFiscal(string linea)
        {
            // The closing line uses the "810" prefix.
            this.lcadena = "810" + linea;
            port_status = Mi_Enlace.SendCmd(this.lcadena);
            return port_status;
        }

        /// <summary>
        /// Lee ultimo reporte Z
        /// </summary>
        public override string UltimoZ()
        {
            string lectura;
            // The printer writes its "S1" report to nombre.txt, which is resolved against the
            // process's current directory. Only the first line is then read.
            port_status = TFHKA350StarPan.Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            using (StreamReader sr = new StreamReader("nombre.txt"))
            {
                lectura = null;
                lectura = sr.ReadLine();
            }
            // Returns characters 42–49. The first line must have at least 50 characters, otherwise
            // Substring throws. An empty file makes ReadLine return null, and the Substring call
            // then throws.
            return lectura.Substring(42, 8);
        }

        /// <summary>
        /// Lee ultima factura
        /// </summary>
        public override string UltimaFactura()
        {
            string lectura;
            port_status = TFHKA350StarPan.Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            using (StreamReader sr = new StreamReader("nombre.txt"))
            {
                lectura = null;
                lectura = sr.ReadLine();
            }
            // Returns characters 20–27 of the same first line of the "S1" report.
            return lectura.Substring(20, 8);
        }

        public override string UltimaNC()
        {
            string lectura;
            port_status = TFHKA350StarPan.Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            using (StreamReader sr = new StreamReader("nombre.txt"))
            {
                lectura = null;
                lectura = sr.ReadLine();
            }
            // The last credit note is characters 87 to 94.
            return lectura.Substring(87, 8);
        }

        /// <summary>
        /// Lee serial de la impresora
        /// </summary>
        public override string SerialImpre()
        {
            string lectura;
            port_status = TFHKA350StarPan.Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            using (StreamReader sr = new StreamReader("nombre.txt"))
            {
                lectura = null;
                lectura = sr.ReadLine();
            }
            // Returns characters 102–114, so the first line must have at least 115 characters.
            return lectura.Substring(102, 13);
        }

        /// <summary>
        /// Prueba conexión impresora
        /// </summary>
        public override bool ProbarConexion()
        {
            // Only ObjectDisposedException is turned into false; any other exception from the link
            // propagates to the caller.
            try
            {
                Mi_Enlace.CloseFpctrl();
                Mi_Enlace.OpenFpctrl(PuertoImpresora);
                // The result comes from CheckFprinter after a fresh open, not from a SendCmd.
                bool porStatus = TFHKA350StarPan.Mi_Enlace.CheckFprinter();

                return porStatus;
            }
            catch (ObjectDisposedException)
            {
                return false;
            }
        }

        /// <summary>
        /// Returns the first iLongitud characters, for example "ABC" for ("ABCDE", 3). A length
        /// greater than the string's, such as 3 for "AB", returns an empty string, as does any
        /// length of zero or less. A null string throws.
        /// </summary>
        public string FuncionLeft(string sCadena, int iLongitud)
        {
            string sRetorno = String.Empty;
            if (iLongitud > sCadena.Length)
            {
                return String.Empty;
            }
            else
            {
                for (int iIteracion = 0; iIteracion < iLongitud; iIteracion++)
                {
                    sRetorno += sCadena[iIteracion].ToString();
                }
                return sRetorno;
            }
        }

        public override bool PermiteRecargoGlobal()
        {
            return true;
        }
        #endregion


        public override bool AbrirGaveta()
        {
            // Returns the send result directly without updating port_status.
            this.lcadena = "w";
            return Mi_Enlace.SendCmd(this.lcadena);
        }

        public override bool ManejaComentario()
        {
            return true;
        }

        public override bool ManejaComentarioFinal()
        {
            return false;
        }

        public override string[] MensajeError()
        {
            throw new NotImplementedException();
        }

        public override string ModoImpre()
        {
            throw new NotImplementedException();
        }

        public override bool RenglonesComentario(string linea)
        {
            // The send result is kept in port_status, but the method returns true regardless.
            port_status = Mi_Enlace.SendCmd("@" + linea);
            return true;
        }

        public override void imprimeComentarioFinal(string comentario, string vendedor, string turno, string num_fac, string caja, string sucursal, string supervisor, string items)
        {
            throw new NotImplementedException();
        }

        public override bool CierreDevolucionParcial(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo)
        {
            int iParteDecimal = 0;
            int iParteEntera = 0;

            string montoRecargoDescuento = String.Empty;


            // Same net discount or surcharge logic as CierreFacturaParcialInterno: "3" first, then
            // the difference as "p+" or "p-".
            if (descuento > 0 || recargo > 0)
            {
                this.lcadena = "3";

                port_status = Mi_Enlace.SendCmd(this.lcadena);
                if (recargo > descuento)
                {
                    this.lcadena = "p+";//Recargo
                    recargo = recargo - descuento;
                }
                else
                {
                    this.lcadena = "p-";//Descuento
                    recargo = descuento - recargo;
                }

                iParteEntera = (int)Decimal.Truncate(recargo);
                iParteDecimal = (int)Decimal.Truncate(((recargo - iParteEntera) * 100));
                montoRecargoDescuento = String.Format("{0:00}", iParteEntera);
                montoRecargoDescuento += String.Format("{0:00}", iParteDecimal);

                this.lcadena += montoRecargoDescuento;

                port_status = Mi_Enlace.SendCmd(this.lcadena);
            }

            return port_status;
        }

        public override bool ErrorEstatus()
        {
            var listaErrores = new Dictionary<string, string>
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
                                {"153", "Error en la Apertura del Archivo"},
                            };

            // ReadFpStatus refreshes Status_Error before it is split.
            Mi_Enlace.ReadFpStatus();

            // The third space-separated token of Status_Error is looked up in the table. A known
            // code throws ErrorStatusException with its message. An unknown code returns true, and
            // a status with fewer than three tokens throws IndexOutOfRangeException.
            if (listaErrores.Keys.Count(clave => clave == Mi_Enlace.Status_Error.Split(' ')[2]) > 0)
                throw new ErrorStatusException(listaErrores[Mi_Enlace.Status_Error.Split(' ')[2]]);

            return true;
        }
        public override short TipoComentarioRenglon()
        {
            return 1;
        }

        /// <summary>
        /// Reimprimir factura
        /// </summary>
        /// <returns>Retorna verdadero si se realizo con exito la impresiòn</returns>
        public override bool ReimprimirFactura(string sNumeroFiscal)
        {
            // Drops the first character and keeps the next seven, so the input needs at least 8
            // characters. For example, "00001234" becomes "0001234", and the command is
            // "RF00012340001234", with the same number sent twice.
            sNumeroFiscal = sNumeroFiscal.Substring(1, 7);
            this.lcadena = "RF" + sNumeroFiscal + sNumeroFiscal;
            port_status = Mi_Enlace.SendCmd(this.lcadena);
            return port_status;
        }
        /// <summary>
        /// Reimprimir NotaDeCredito
        /// </summary>
        /// <returns>Retorna verdadero si se realizo con exito la impresiòn</returns>
        public override bool ReimprimirNotaDeCredito(string sNumeroFiscal)
        {
            // Same trimming as ReimprimirFactura, but with the "RC" prefix.
            sNumeroFiscal = sNumeroFiscal.Substring(1, 7);
            this.lcadena = "RC" + sNumeroFiscal + sNumeroFiscal;
            port_status = Mi_Enlace.SendCmd(this.lcadena);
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

        public override bool Permite100x100DescRenglon()
        {
            return true;
        }

        public override int DecimalesCantidad()
        {
            // Matches the three fractional digits used when quantities are encoded on item lines.
            return 3;
        }

        public override string TotalFactEnCurso()
        {
            return "";
        }
    }
}
