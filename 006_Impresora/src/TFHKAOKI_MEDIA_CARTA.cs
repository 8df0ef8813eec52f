/*
 * Drives a fiscal printer through a Tfhka link by building fixed-width text commands and sending
 * them one at a time with SendCmd. The two header methods close and reopen the port named by
 * PuertoImpresora. ProbarConexion also reopens it. Every other command reuses whatever link is
 * already open, so a document must start with one of those calls. The link sits in a static field,
 * so all instances share it. Most methods leave the last command text in lcadena and its result in
 * port_status, and return that last result, so a later success can hide an earlier failure. Status
 * queries upload a report to nombre.txt and cut fields out of its first line at fixed offsets.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using TFHKADIR;
using System.Xml.Linq;
using System.IO;


namespace Impresora
{
    /// <summary>
    /// Implements the Impresora contract for this printer. The capability methods near the end tell
    /// shared code which features it may call, and DecimalesCantidad matches the three-digit
    /// fraction field used in item quantities.
    /// </summary>
    public class TFHKAOKI_MEDIA_CARTA:Impresora
    {
        private string puertoImpresora;
        /// <summary>
        /// Holds the text of the most recent command built by a method. It is overwritten on each
        /// call.
        /// </summary>
        public string lcadena;
        /// <summary>
        /// Holds the result of the most recent SendCmd in most methods. Methods that send nothing
        /// leave the previous value in place.
        /// </summary>
        public bool port_status;
        /// <summary>
        /// Static, so every instance uses the same link, and each constructor call replaces it for
        /// all of them.
        /// </summary>
        public static Tfhka Mi_Enlace;

        /// <summary>
        /// Without an argument the printer is assumed to be on COM1.
        /// </summary>
        public TFHKAOKI_MEDIA_CARTA()
          : this("COM1")
        {
        }

        public TFHKAOKI_MEDIA_CARTA(string Puerto)
        {
            this.PuertoImpresora = Puerto;
            // Only the link object is created here. The port is opened later by OpenFpctrl in the
            // header methods or in ProbarConexion.
            Mi_Enlace = new Tfhka(Puerto);
        }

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

        public override string[] MensajeError()
        {
            throw new System.NotImplementedException("mensajeError");
        }
        public override string Modelo()
        {
            return "TFHKVENOKIMEDIA";
        }
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit)
        {

            // Closing before opening lets the header start on a freshly opened port even if a
            // previous connection is still open.
            Mi_Enlace.CloseFpctrl();
            Mi_Enlace.OpenFpctrl(this.PuertoImpresora);


            // The comparison is case-insensitive. Any address containing <custom> is taken as an
            // XML layout instead of a plain address.
            if (!direccion.ToLower().Contains("<custom>".ToLower()))
            {
                // Five fixed lines numbered 01 to 05 are sent, each a label followed by the
                // caller's value.
                lcadena = "i01Cliente: " + cliente;
                port_status = Mi_Enlace.SendCmd(lcadena);
                lcadena = "i02C.I./R.I.F. : " + rif;
                port_status = Mi_Enlace.SendCmd(lcadena);
                lcadena = "i03Dirc: " + direccion;
                port_status = Mi_Enlace.SendCmd(lcadena);
                lcadena = "i04Tlf: " + telefono;
                port_status = Mi_Enlace.SendCmd(lcadena);
                lcadena = "i05Numero: " + Nfact_profit;
                port_status = Mi_Enlace.SendCmd(lcadena);
            }
            else
            {

                // The text must parse as XML whose root element is custom. Otherwise Parse throws,
                // or Element returns null and the next call throws.
                XDocument doc = XDocument.Parse(direccion);
                int indice = 1;

                // Lines under I102 are used first. Lines under I103 are read only when I102 has
                // none.
                var linea = doc.Element("custom").Descendants("I102").Descendants("linea");

                if (linea.Count() == 0)
                    linea = doc.Element("custom").Descendants("I103").Descendants("linea");
                foreach (XElement item in linea)
                {
                    // The format "0#" gives at least two digits, so 1 becomes "i01", 9 becomes
                    // "i09" and 10 becomes "i10". If neither section has lines, nothing is sent.
                    lcadena = "i" + indice.ToString("0#") + item.Value;
                    port_status = Mi_Enlace.SendCmd(lcadena);
                    indice++;
                }

            }
            // Only the last command's result is returned. In the custom branch with no lines, this
            // is whatever port_status held before the call.
            return port_status;
        }

        #region metodos nuevos
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string tipo, string ncf, string exonerado)
        { return true; }
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol)
        {
            Mi_Enlace.CloseFpctrl();
            Mi_Enlace.OpenFpctrl(this.PuertoImpresora);

            if (!direccion.ToLower().Contains("<custom>".ToLower()))
            {
                lcadena = "i01Cliente: " + cliente;
                port_status = Mi_Enlace.SendCmd(lcadena);
                lcadena = "i02C.I./R.I.F. : " + rif + " Dirc: " + direccion;
                port_status = Mi_Enlace.SendCmd(lcadena);
                // Trim throws on null, so Ndevol, serial and Nfact_profit must be non-null here.
                lcadena = "i03Dev: " + Ndevol.Trim();
                port_status = Mi_Enlace.SendCmd(lcadena);
                lcadena = "i04Serial: " + serial.Trim() + " Fact: " + Nfact_profit.Trim();
                port_status = Mi_Enlace.SendCmd(lcadena);
                // fechafact needs at least ten characters or Substring throws. A sixteen-character
                // value becomes its first ten characters, a space, then its last six.
                lcadena = "i05Fecha/Hora: " + fechafact.Substring(0, 10) + " " + fechafact.Substring(10, fechafact.Length - 10);
                port_status = Mi_Enlace.SendCmd(lcadena);
            }
            else
            {
                XDocument doc = XDocument.Parse(direccion);
                int indice = 1;

                var linea = doc.Element("custom").Descendants("I102").Descendants("linea");

                if (linea.Count() == 0)
                    linea = doc.Element("custom").Descendants("I103").Descendants("linea");

                foreach (XElement item in linea)
                {
                    lcadena = "i" + indice.ToString("0#") + item.Value;
                    port_status = Mi_Enlace.SendCmd(lcadena);
                    indice++;
                }

            }
            return port_status;
        }
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol, string tipo, string ncf, string ncf_afec,string exonerado,string Nfac_afec)
        { return true; }
        public override bool ReporteZ()
        {
            // After sending, the calling thread is blocked for 40 seconds before the result is
            // returned.
            port_status = Mi_Enlace.SendCmd("I0Z");
            System.Threading.Thread.Sleep(40000);
            return port_status;
        }
        public override bool ReporteX()
        {
            // Unlike ReporteZ, this returns as soon as SendCmd does.
            port_status = Mi_Enlace.SendCmd("I0X");
            return port_status;
        }

        /// <summary>
        /// Builds one sale line as rate prefix, ten-digit price, eight-digit quantity and
        /// description. It sends that line, then sends a "p-" line when descuento is positive.
        /// </summary>
        public override bool RenglonesFactura(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, decimal montoDescuento, Dictionary<string, string> ComandoAux)
        {
            string i1 = "00000000", i2 = "0000000000";
            decimal precioTotal = 0;
            double precio_t_impuesto = 0;
            string stringDescuento = "0000";
            int enteros = 0, decimales = 0;
            string price = string.Empty, cant = string.Empty;

            

            // A non-empty ComandoAux overrides tasa entirely, and it must then contain the key
            // TASA or the indexer throws.
            if (ComandoAux.Count > 0)
            {
                lcadena = ComandoAux["TASA"].ToString();
            }
            else
            {
                decimal tasaTemp;

                // A numeric rate picks the prefix: 12 or 16 gives "!", 8 gives a double quote, 22
                // gives "#", and any other number gives a space. A prefix passed in directly is
                // kept, and anything else falls back to a space.
                if (decimal.TryParse(tasa, out tasaTemp))
                {
                    if (tasaTemp == 12M || tasaTemp == 16M)
                        lcadena = "!";
                    else if (tasaTemp == 8M)
                        lcadena = "\"";
                    else if (tasaTemp == 22M)
                        lcadena = "#";
                    else lcadena = " ";
                }
                else if (tasa.Trim() == "!" || tasa.Trim() == "\"" || tasa.Trim() == "#")
                {
                    lcadena = tasa.Trim();
                }
                else
                {
                    lcadena = " ";
                }
            }

            // The fraction is truncated to three digits. For example, 2.5 gives "00002" plus
            // "500", so "00002500".
            enteros = (int)decimal.Truncate(cantidad);
            decimales = (int)decimal.Truncate((cantidad - enteros) * 1000);
            cant = string.Format("{0:00000}", enteros);
            cant += string.Format("{0:000}", decimales);

            // The price keeps two truncated decimals. For example, 12.349 gives "00000012" plus
            // "34", so "0000001234".
            enteros = (int)decimal.Truncate(precio);
            decimales = (int)decimal.Truncate((precio - enteros) * 100);
            price = string.Format("{0:00000000}", enteros);
            price += string.Format("{0:00}", decimales);

            precioTotal = (cantidad * 1000);

            i1 += precioTotal.ToString();

            i2 += precio_t_impuesto.ToString();

            // Short descriptions are padded to 37 characters. Longer ones are sent whole up to 117
            // characters and cut there.
            descripcion = descripcion.Trim().PadRight(37, ' ');
            lcadena += price
                    +  cant
                    + (descripcion.Length > 117 ? descripcion.Substring(0 ,117) : descripcion);
            port_status = Mi_Enlace.SendCmd(lcadena);

            // The amount is written as two integer digits and two decimals. For example, 5.5 gives
            // "p-0550". Values of 100 or more make the integer part longer than two digits.
            if (descuento > 0)
            {
                enteros = (int)decimal.Truncate(descuento);
                decimales = (int)decimal.Truncate((descuento - enteros) * 100);
                cant = string.Format("{0:00}", enteros);
                cant += string.Format("{0:00}", decimales);

                descuento *= 100;
                stringDescuento = descuento.ToString();

                stringDescuento = "0000" + stringDescuento;

                lcadena = "p-";
                lcadena += cant;
                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            return port_status;
        }
        public override bool CierreFacturaParcial3085(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            // Passes an empty footer, so the decree lines below are not printed through this entry
            // point.
            return this.CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
        }

        public override bool CierreFacturaParcial(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            return this.CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
        }

        /// <summary>
        /// When descuento or recargo is positive, this sends "3" first. It then sends one net
        /// adjustment, "p+" when recargo is larger and "p-" otherwise. When MensajeFooter is
        /// "DECRETO3085", it adds two fixed text lines.
        /// </summary>
        public override bool CierreFacturaParcialInterno(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo, string MensajeFooter)
        {
            int decimales = 0, enteros = 0;
            string m = string.Empty;

            if (descuento > 0 || recargo > 0)
            {
                lcadena = "3";
                port_status = Mi_Enlace.SendCmd(lcadena);

                // Only the difference is sent. For example, recargo 10 and descuento 3 give
                // "p+0700", while equal values fall to the else branch and give "p-0000".
                if (recargo > descuento)
                {
                    lcadena = "p+";
                    recargo -= descuento;
                }
                else
                {
                    lcadena = "p-";
                    recargo = descuento - recargo;
                }

                enteros = (int)decimal.Truncate(recargo);
                decimales = (int)decimal.Truncate((recargo - enteros) * 100);
                m = string.Format("{0:00}", enteros);
                m += string.Format("{0:00}", decimales);

                string descuentoString = "0000";

                recargo *= 100;
                descuentoString = recargo.ToString();

                descuentoString = "0000" + descuentoString;

                lcadena += m;
                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            // Neither public wrapper passes this text, so the footer appears only when a caller
            // invokes this method directly with it.
            if (MensajeFooter.Equals("DECRETO3085"))
            {
                lcadena = "i00SE APLICARA REBAJA DEL I.V.A.";
                port_status = Mi_Enlace.SendCmd(lcadena);
                lcadena = "i01SEGUN DECRETO 3.085/G.0.41.239";
                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            return port_status;
        }
        /// <summary>
        /// Converts each amount to a string so the shared closing routine can parse it back. Both
        /// steps use the current culture, so the round trip keeps the value.
        /// </summary>
        public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<string, decimal> formPago)
        {
            Dictionary<string, string> temp = new Dictionary<string, string>();

            foreach (KeyValuePair<string, decimal> item in formPago)
                temp.Add(item.Key, item.Value.ToString());


            return CierreFacturaFinalS(tipo, telef, direc, vendedor, turno, num_fac, caja, sucursal, cajero, totalItems, vuelto, totalPag, temp);
        }

        private int CierreFacturaFinalS(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<string, string> formPago)
        {
            int enteros = 0, decimales = 0;
            string g = string.Empty;
            bool pagosOk = true;

            // With a null dictionary no payment is sent, and only the closing command goes out.
            if (formPago != null)
            {
                // Only the keys "02", "05" and "09" are read, in that order, and other keys are
                // ignored. Each value must parse as a decimal or Parse throws.
                if (formPago.ContainsKey("02") && formPago["02"] != null && decimal.Parse(formPago["02"]) > 0)
                {
                    enteros = (int)decimal.Truncate(decimal.Parse(formPago["02"]));
                    decimales = (int)decimal.Truncate((decimal.Parse(formPago["02"]) - enteros) * 100);
                    // The amount becomes ten integer digits and two truncated decimals. For
                    // example, 150.75 gives "201" + "0000000150" + "75".
                    g = string.Format("{0:0000000000}", enteros);
                    g += string.Format("{0:00}", decimales);
                    // Because of short-circuit evaluation, once a payment is rejected no later
                    // payment command is sent.
                    pagosOk = pagosOk && Mi_Enlace.SendCmd("201" + g);
                }


                if (formPago.ContainsKey("05") && formPago["05"] != null && decimal.Parse(formPago["05"]) > 0)
                {
                    enteros = (int)decimal.Truncate(decimal.Parse(formPago["05"]));
                    decimales = (int)decimal.Truncate((decimal.Parse(formPago["05"]) - enteros) * 100);
                    g = string.Format("{0:0000000000}", enteros);
                    g += string.Format("{0:00}", decimales);
                    pagosOk = pagosOk && Mi_Enlace.SendCmd("205" + g);
                }


                if (formPago.ContainsKey("09") && formPago["09"] != null && decimal.Parse(formPago["09"]) > 0)
                {
                    enteros = (int)decimal.Truncate(decimal.Parse(formPago["09"]));
                    decimales = (int)decimal.Truncate((decimal.Parse(formPago["09"]) - enteros) * 100);
                    g = string.Format("{0:0000000000}", enteros);
                    g += string.Format("{0:00}", decimales);
                    pagosOk = pagosOk && Mi_Enlace.SendCmd("209" + g);
                }
            }


            // The closing command is sent whether or not any payment was sent, but not after a
            // rejected payment. The method returns 1 only when the printer accepted every command.
            port_status = pagosOk && Mi_Enlace.SendCmd("101");


            return port_status ? 1 : 0;

        }

        /// <summary>
        /// Returns true only if both commands succeeded. The second command is sent with a fixed
        /// zero amount.
        /// </summary>
        public override bool CierreDevolucion(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto)
        {
            lcadena = "3";
            port_status = Mi_Enlace.SendCmd(lcadena);
            lcadena = "f01000000000000";
            port_status = Mi_Enlace.SendCmd(lcadena) && port_status;
            return port_status;
        }
        /// <summary>
        /// Returns an empty string whatever it is given.
        /// </summary>
        public string quita(string cadena)
        {
            return string.Empty;
        }

        public override string Modelo2()
        {
            // The command has the same shape as a "02" payment of 30.00 built by
            // CierreFacturaFinalS. The method returns the text "True" or "False".
            lcadena = "201000000003000";
            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status.ToString();
            
        }

        /// <summary>
        /// Same layout and discount handling as RenglonesFactura, but the rate prefixes are "d0" to
        /// "d3" and a pre-coded prefix must be one of "d1", "d2" or "d3".
        /// </summary>
        public override bool RenglonesDevolucion(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, Dictionary<string, string> ComandoAux)
        {
            string i1 = "00000000", i2 = "0000000000";
            decimal precioTotal = 0;
            double precio_t_impuesto = 0;
            string stringDescuento = "0000";
            int enteros = 0, decimales = 0;
            string price = string.Empty, cant = string.Empty;

            if (ComandoAux.Count > 0)
            {
                lcadena = ComandoAux["TASA"].ToString();
            }
            else
            {
                decimal tasaTemp;

                if (decimal.TryParse(tasa, out tasaTemp))
                {
                    if (tasaTemp == 12M || tasaTemp == 16M)
                        lcadena = "d1";
                    else if (tasaTemp == 8M)
                        lcadena = "d2";
                    else if (tasaTemp == 22M)
                        lcadena = "d3";
                    else lcadena = "d0";
                }
                else if (tasa.Trim() == "d1" || tasa.Trim() == "d2" || tasa.Trim() == "d3")
                {
                    lcadena = tasa.Trim();
                }
                else
                {
                    lcadena = "d0";
                }
            }
            

            enteros = (int)decimal.Truncate(cantidad);
            decimales = (int)decimal.Truncate((cantidad - enteros) * 1000);
            cant = string.Format("{0:00000}", enteros);
            cant += string.Format("{0:000}", decimales);

            enteros = (int)decimal.Truncate(precio);
            decimales = (int)decimal.Truncate((precio - enteros) * 100);
            price = string.Format("{0:00000000}", enteros);
            price += string.Format("{0:00}", decimales);

            precioTotal = (cantidad * 1000);

            i1 += precioTotal.ToString();

            i2 += precio_t_impuesto.ToString();

            descripcion = descripcion.Trim().PadRight(37, ' ');
            lcadena += price
                    +  cant
                    + (descripcion.Length > 117 ? descripcion.Substring(0, 117) : descripcion);
            port_status = Mi_Enlace.SendCmd(lcadena);

            if (descuento > 0)
            {
                enteros = (int)decimal.Truncate(descuento);
                decimales = (int)decimal.Truncate((descuento - enteros) * 100);
                cant = string.Format("{0:00}", enteros);
                cant += string.Format("{0:00}", decimales);

                descuento *= 100;
                stringDescuento = descuento.ToString();

                stringDescuento = "0000" + stringDescuento;

                lcadena = "p-";
                lcadena += cant;
                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            return port_status;
        }

        /// <summary>
        /// Sends a single line for a returned item, with no discount command. It uses a nine-digit
        /// price followed by a literal "0", and this layout differs from the other line methods.
        /// </summary>
        public override bool DevuelveRenglon(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento)
        {
            string i1 = "0000000000", i2 = "00000000";
            int descuento_total = 0;
            double precio_t_impuesto = 0;
            int enteros = 0, decimales = 0;
            string price = string.Empty, cant = string.Empty;

            lcadena = string.Empty;

            // A negative quantity is made positive, so -2 and 2 produce the same field.
            if (cantidad < 0)
                cantidad *= -1;

            // Unlike the other line methods, the rate must be numeric. A non-numeric or
            // null-derived failure from Convert.ToDecimal surfaces as an exception.
            decimal tasaTemp = Convert.ToDecimal(tasa);

            // The same rate table as the sale lines picks one of three characters. Any other rate
            // uses the character with code 0xA0.
            if (tasaTemp == 12M || tasaTemp == 16M)
                lcadena = "¡";
            else if (tasaTemp == 8M)
                lcadena = "¢";
            else if (tasaTemp == 22M)
                lcadena = "£";
            else lcadena += (char)Convert.ToInt32("A0", 16);

            enteros = (int)decimal.Truncate(cantidad);
            // Three truncated decimal digits of the quantity are written into a three-digit
            // field. For example, 1.25 gives "00001250".
            decimales = (int)decimal.Truncate((cantidad - enteros) * 1000);
            cant = string.Format("{0:00000}", enteros);
            cant += string.Format("{0:000}", decimales);

            enteros = (int)decimal.Truncate(precio);
            decimales = (int)decimal.Truncate((precio - enteros) * 100);
            // Seven integer digits and two decimals are used here. For example, 12.5 gives
            // "0000012" plus "50".
            price = string.Format("{0:0000000}", enteros);
            price += string.Format("{0:00}", decimales);


            i1 += descuento_total.ToString();

            i2 += precio_t_impuesto.ToString();

            // The description is trimmed and cut at 120 characters but not padded.
            lcadena += price
                    + "0"
                    + cant
                    + (descripcion.Trim().Length > 120 ? descripcion.Trim().Substring(0, 120) : descripcion.Trim());
            port_status = Mi_Enlace.SendCmd(lcadena);
            
            return port_status;

        }

        public override bool LimpiaBuffer()
        {
            lcadena = "e";
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }

        public override bool AnularFactura()
        {
            lcadena = "7";
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }

        /// <summary>
        /// Non-fiscal text is opened with a fixed title line. It continues with "800" lines from
        /// RenglonDocumentoNOFiscal and ends with one "810" line from CierreDocumentoNOFiscal.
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

        public override string UltimoZ()
        {
            // The upload result is stored but not checked. If the upload does not write the file,
            // an older nombre.txt is read, or StreamReader throws if none exists.
            port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            string linea = null;
            // The relative path resolves against the process's current working directory. The same
            // file is shared by all four status methods.
            using (StreamReader actual_archivo = new StreamReader("nombre.txt"))
                linea = actual_archivo.ReadLine();
            // Eight characters starting at offset 42 of the first line are returned. A line
            // shorter than 50 characters makes Substring throw.
            return linea.Substring(42, 8);
        }
        public override string UltimaFactura()
        {
            port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            string linea = null;
            using (StreamReader actual_archivo = new StreamReader("nombre.txt"))
                linea = actual_archivo.ReadLine();
            // Same report as UltimoZ, but the field starts at offset 20.
            return linea.Substring(20, 8);
        }

        public override string UltimaNC()
        {
            port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            string linea = null;
            using (StreamReader actual_archivo = new StreamReader("nombre.txt"))
                linea = actual_archivo.ReadLine();
            // Same report, with eight characters starting at offset 87.
            return linea.Substring(87, 8);
        }

        public override string SerialImpre()
        {
            port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            string linea = null;
            using (StreamReader actual_archivo = new StreamReader("nombre.txt"))
                linea = actual_archivo.ReadLine();
            // Same report, with ten characters starting at offset 65.
            return linea.Substring(65, 10);
        }

        /// <summary>
        /// Reopens the port like the header methods do, so a successful test also leaves the link
        /// open for later commands.
        /// </summary>
        public override bool ProbarConexion()
        {
            try
            {
                // Only ObjectDisposedException is turned into false. Any other exception from the
                // link reaches the caller.
                Mi_Enlace.CloseFpctrl();
                Mi_Enlace.OpenFpctrl(this.PuertoImpresora);
                return Mi_Enlace.CheckFprinter();
            }
            catch (ObjectDisposedException )
            {
                return false;
            }
        }

        /// <summary>
        /// Returns the first iLongitud characters, or an empty string when iLongitud exceeds the
        /// length. For example, ("ABCDE", 3) gives "ABC", ("AB", 3) gives "", and zero or a
        /// negative length also gives "".
        /// </summary>
        public string FuncionLeft(string sCadena, int iLongitud)
        {

            string temp = string.Empty;

            if (iLongitud > sCadena.Length)
            {
                return string.Empty;
            }
            else
            {
                for (int i = 0; i < iLongitud; i++)
                {
                    temp += sCadena[i].ToString();
                }
            }

            return temp;

        }

        public override bool PermiteRecargoGlobal()
        { return true; }

        public override bool AbrirGaveta()
        {
            lcadena = "w";
            return Mi_Enlace.SendCmd(lcadena);
        }

        public override bool RenglonesComentario(string linea)
        {
            // The send result is stored, but the method reports true regardless.
            port_status = Mi_Enlace.SendCmd("@" + linea);
            return true;
        }

        /// <summary>
        /// When the text contains &lt;custom&gt;, lines under P102, or under P103 if P102 has none,
        /// are sent as numbered "i" lines. Otherwise each non-empty field is sent as its own "@"
        /// line, and num_fac is never sent.
        /// </summary>
        public override void imprimeComentarioFinal(string comentario, string vendedor, string turno, string num_fac, string caja, string sucursal, string supervisor, string items)
        {
            // The lowercased text is searched for "<custom>". As in the headers, the XML root must
            // then be named custom for Element to find it.
            if (comentario.ToLower().Contains("<custom>"))
            {
                int indice = 1;

                XDocument doc = XDocument.Parse(comentario);
                var linea = doc.Element("custom").Descendants("P102").Descendants("linea");

                if (linea.Count() == 0)
                    linea = doc.Element("custom").Descendants("P103").Descendants("linea");

                foreach (XElement item in linea)
                {
                    port_status = Mi_Enlace.SendCmd("i" + indice.ToString("0#") + item.Value);
                    indice++;
                }
            }
            else
            {
                // Each field is compared only with string.Empty. A null field is not skipped and
                // is sent as "@" alone, except comentario, whose ToLower call above would already
                // throw on null.
                if (comentario != string.Empty)
                    port_status = Mi_Enlace.SendCmd("@" + comentario);
                if (vendedor != string.Empty)
                    port_status = Mi_Enlace.SendCmd("@" + vendedor);
                if (turno != string.Empty)
                    port_status = Mi_Enlace.SendCmd("@" + turno);
                if (caja != string.Empty)
                    port_status = Mi_Enlace.SendCmd("@" + caja);
                if (sucursal != string.Empty)
                    port_status = Mi_Enlace.SendCmd("@" + sucursal);
                if (supervisor != string.Empty)
                    port_status = Mi_Enlace.SendCmd("@" + supervisor);
                if (items != string.Empty)
                    port_status = Mi_Enlace.SendCmd("@" + items);
            }
        }

        /// <summary>
        /// Same net adjustment as CierreFacturaParcialInterno, including the "3" sent first, but
        /// without the footer option.
        /// </summary>
        public override bool CierreDevolucionParcial(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo)
        {
            int enteros = 0, decimales = 0;

            string m = string.Empty;


            if (descuento > 0 || recargo > 0)
            {
                lcadena = "3";
                port_status = Mi_Enlace.SendCmd(lcadena);

                if (recargo > descuento)
                {
                    lcadena = "p+";
                    recargo -= descuento;
                }
                else
                {
                    lcadena = "p-";
                    recargo = descuento - recargo;
                }

                enteros = (int)decimal.Truncate(recargo);
                decimales = (int)decimal.Truncate((recargo - enteros) * 100);
                m = string.Format("{0:00}", enteros);
                m += string.Format("{0:00}", decimales);

                string descuentoString = "0000";

                recargo *= 100;
                descuentoString = recargo.ToString();

                descuentoString = "0000" + descuentoString;

                lcadena += m;
                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            return port_status;
        }

        public override bool ReimprimirFactura(string sNumeroFiscal)
        {
            // The input needs at least eight characters. Characters 1 to 7 are taken, skipping the
            // first, and written twice, so "00001234" gives "RF00012340001234".
            sNumeroFiscal = sNumeroFiscal.Substring(1, 7);
            lcadena = "RF" + sNumeroFiscal + sNumeroFiscal;
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }

        public override bool ReimprimirNotaDeCredito(string sNumeroFiscal)
        {
            sNumeroFiscal = sNumeroFiscal.Substring(1, 7);
            // Same extraction as ReimprimirFactura, but with the "RC" prefix.
            lcadena = "RC" + sNumeroFiscal + sNumeroFiscal;
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }

        public override bool ManejaComentario()
        {
            return true;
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
            // Matches the three truncated decimal digits written into every quantity field above.
            return 3;
        }
        public override bool PermiteDescRenglon()
        {
            return true;
        }

        public override bool PermiteDescGlobal()
        { return true; }

        /// <summary>
        /// metodo redefinido segun lo definido en el padre indica que de inicio no dispone del 
        /// metodo tal cual se ejecuta
        /// </summary>
        public override bool CapacidadDevuelveRparcial()
        { return false; }

        public override bool ManejaComentarioFinal()
        { return true; }

        /// <summary>
        /// Indica si se debe levantar el error reportado por el fiscal; para esta impresora siempre es si.
        /// </summary>
        /// <returns></returns>
        public override bool ErrorEstatus()
        { return true; }

        /// <summary>
        /// Indica el tipo de dispositivo contra el cual se emiten los comentarios; para esta impresora
        /// el comentario final se realiza por el mismo mecanismo que el comentario por renglon.
        /// </summary>
        /// <returns></returns>
        public override short TipoComentarioRenglon()
        { return 1; }

        public override string ModoImpre()
        {
            throw new System.NotImplementedException();
        }

        public override string TotalFactEnCurso()
        { return ""; }
        #endregion
    }

}
