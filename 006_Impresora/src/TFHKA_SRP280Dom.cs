/*
 * Drives a fiscal receipt printer through one shared Tfhka link object, turning invoice, return
 * and non-fiscal document operations into text commands sent with SendCmd. A sale opens with
 * EncabezadoFactura and a return with EncabezadoDevolucion; both close and reopen the port first.
 * Item lines follow through RenglonesFactura, RenglonesDevolucion or DevuelveRenglon, and the
 * document ends with CierreFacturaParcial and CierreFacturaFinal, or with CierreDevolucion. Most
 * steps leave the last built command in lcadena and the last send result in port_status. Status
 * queries upload an S1, S2 or S3 report to a text file and cut fixed-position pieces from its
 * first line. Failures are reported through ObtenerError, which maps the printer's status codes to
 * Spanish text.
 */
using System;
using System.Collections.Generic;
using System.Xml.Linq;
using System.Linq;
using System.IO;
using System.Threading;

namespace Impresora
{
    /// <summary>
    /// Implements the Impresora contract for this printer family; capability methods answer with
    /// constants, and the rest build command strings and send them over Mi_Enlace.
    /// </summary>
    public class TFHKA_SRP280Dom : Impresora
    {
        /// <summary>
        /// Port name used by OpenFpctrl whenever a header or a connection test reopens the link.
        /// </summary>
        private String puertoImpresora;
        /// <summary>
        /// Scratch buffer holding the command most recently built; almost every method overwrites
        /// it before sending.
        /// </summary>
        public string lcadena;
        public string lcadena2;
        public string lcadena3;
        /// <summary>
        /// Result of the most recent SendCmd that was stored; methods return it, so a method that
        /// sends nothing returns whatever an earlier call left here.
        /// </summary>
        public bool port_status;
        /// <summary>
        /// Static, so all instances share one link, and every constructor replaces it with a link
        /// built for its own port.
        /// </summary>
        public static TFHKADIR.Tfhka Mi_Enlace;

        /// <summary>
        /// With no port given, the printer is assumed to be on COM1.
        /// </summary>
        public TFHKA_SRP280Dom()
        {
            this.PuertoImpresora = "COM1";
            Mi_Enlace = new TFHKADIR.Tfhka(PuertoImpresora);
        }

        public TFHKA_SRP280Dom(String puerto)
        {
            this.PuertoImpresora = puerto;
            Mi_Enlace = new TFHKADIR.Tfhka(puerto);
        }

        public override short LargoComentReng
        {
            get { return 54; }
        }

        public String PuertoImpresora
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

        //Metodos
        #region Métodos

        public override string Modelo()
        {
            // Fixed model string; it sends nothing to the printer.
            return "TFHKDOMSRP280-SRP812-HKA80";
        }

        //Abre un documento fiscal e imprime sus caracteristicas usuales como: Nombre del cliente, dirección, RIF 
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string tipo, string ncf, string exonerado)
        {
            // Builds the invoice header in a fixed order: customer and tax id, an optional name
            // overflow, the ncf command, address or custom lines, then the "/" type command.
            try
            {
                // Closing and reopening on this instance's PuertoImpresora gives each invoice a
                // fresh connection, even though the static link may have been built for another
                // port.
                Mi_Enlace.CloseFpctrl();
                
                Mi_Enlace.OpenFpctrl(PuertoImpresora);
                // AbrirGaveta in this class returns true without sending a command.
                AbrirGaveta();

                // The trimmed name is split at 40 characters: a 55-character name sends its first
                // 40 here and its last 15 later with "i00".
                if (cliente.Trim().Length > 40) lcadena = "iS0" + cliente.Trim().Substring(0, 40);
                else lcadena = "iS0" + cliente.Trim();
                // Each send overwrites port_status, so only the final "/" command's result is
                // checked after the try block.
                port_status = Mi_Enlace.SendCmd(lcadena);

                // The tax id is cut to its first 11 trimmed characters.
                if (rif.Trim().Length > 11) lcadena = "iR0" + rif.Trim().Substring(0, 11);
                else lcadena = "iR0" + rif.Trim();
                port_status = Mi_Enlace.SendCmd(lcadena);

                // Sent only when the name overflowed, after the tax id line.
                if (cliente.Trim().Length > 40)
                {
                    lcadena = "i00" + cliente.Trim().Substring(40, cliente.Trim().Length - 40);
                    port_status = Mi_Enlace.SendCmd(lcadena);
                }

                // The ncf value is trimmed and prefixed with "F".
                lcadena = "F" + ncf.Trim();
                port_status = Mi_Enlace.SendCmd(lcadena);

                
                // The test is case-insensitive, so any address containing "<custom>" in any casing
                // is parsed as XML instead of printed.
                if (!direccion.ToLower().Contains("<custom>"))
                {
                    // The length check and the Substring calls both use the trimmed direccion.
                    if (direccion.Trim().Length > 40)
                    {
                        // A 52-character address is sent as 40 characters on i01 and 12 on i02;
                        // phone and number then move down to i03 and i04.
                        lcadena = "i01" + direccion.Trim().Substring(0, 40);
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "i02" + direccion.Trim().Substring(40, direccion.Trim().Length - 40);
                        port_status = Mi_Enlace.SendCmd(lcadena);
						
						lcadena = "i03Tlf: " + telefono;
                        port_status = Mi_Enlace.SendCmd(lcadena);
						
                        lcadena = "i04Número: " + Nfact_profit;
                        port_status = Mi_Enlace.SendCmd(lcadena);
                    }
                    else
                    {
                        // A short address takes one line, so phone and number use i02 and i03.
                        lcadena = "i01" + direccion.Trim();
                        port_status = Mi_Enlace.SendCmd(lcadena);

						lcadena = "i02Tlf: " + telefono;
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "i03Número: " + Nfact_profit;
                        port_status = Mi_Enlace.SendCmd(lcadena);
                    }
                }
                else
                {
                    // The XML must have a root element named custom; if it doesn't, or it fails to
                    // parse, the exception is caught below and replaced with the printer status
                    // text. Phone and number are not printed in this branch.
                    XDocument documentoXML = XDocument.Parse(direccion);
                    int i = 1;

                    // The linea elements under I100 are used; only if there are none are the ones
                    // under I101 taken.
                    var lineasxml = documentoXML.Element("custom").Descendants("I100").Descendants("linea");
                    if (lineasxml.Count() == 0) lineasxml = documentoXML.Element("custom").Descendants("I101").Descendants("linea");
                    foreach (var linea in lineasxml)
                    {
                        // The "0#" format yields two digits, so the first line goes out as "i01",
                        // the tenth as "i10".
                        lcadena = "i" + i.ToString("0#") + linea.Value;
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        i++;
                    }
                }

                // Type "1" combined with exonerado "V" (any case, trimmed) is sent as type "4";
                // every other type goes out unchanged.
                if (tipo.Trim().Equals("1") && exonerado.Trim().ToUpper().Equals("V")) tipo = "4";
                lcadena = "/" + tipo.Trim();//XDX, Factura tipo A, B, C o D
                port_status = Mi_Enlace.SendCmd(lcadena);
            }
            catch (Exception)
            {
                // Any exception in the sequence, whether from parsing, substrings or the link, is
                // replaced by a new exception whose message is the printer's current status and
                // error.
                throw new Exception(ObtenerError());
            }

            if (!port_status) throw new Exception(ObtenerError());
            return port_status;
        }

        /// <summary>
        /// This overload sends nothing and always reports success.
        /// </summary>
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit)
        {
            return true;
        }

        //Imprime un reporte Z
        public override bool ReporteZ()
        {
            try
            {
                    // After the command the calling thread is blocked for 3000 ms before the
                    // result is returned.
                    port_status = Mi_Enlace.SendCmd("I0Z0");
                    Thread.Sleep(3000);
                return port_status;
                
            }
            catch (Exception e)
            {
                // The exception is rethrown as a plain Exception carrying only the original
                // message.
                throw new Exception(e.Message);
            }

        }

        //Imprime un reporte X
        public override bool ReporteX()
        {
            // Unlike ReporteZ, there is no wait and no exception wrapping here.
            port_status = Mi_Enlace.SendCmd("I0X");
            return port_status;

        }

        /// <summary>
        /// imprime la el reglon de la factura, no se le puede poner al final especificaciones de la factura, solo para el xml que es una caracterirsitica diferente.
        /// </summary>
        /// <param name="tasa"> Alicuota de IVA </param>
        /// <param name="cantidad"> Cantidad</param>
        /// <param name="precio"> precio del producto</param>
        /// <param name="descripcion"> descripcion en el reglon de la facutra</param>
        /// <returns>Retorna si fue exitoso</returns>
        public override bool RenglonesFactura(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, decimal montoDescuento, Dictionary<string, string> ComandoAux)
        {
            // Builds one item command: a one-character tax prefix, a 10-digit price, a 9-digit
            // quantity, then "|code|" and a 36-character description; a nonzero per-line discount
            // follows as a separate command.
            int decim;
            string cantidades = string.Empty;
            string precios = string.Empty;

            string tipo_item = "";
            // ComandoAux must not be null. When it has entries, the prefix comes from its TASA
            // value, or a space if that key is missing, and the tasa argument is ignored.
            if (ComandoAux.Count > 0)
            {
                if (ComandoAux.ContainsKey("TASA")) this.lcadena = ComandoAux["TASA"].ToString();
                else this.lcadena = " ";
                if (ComandoAux.ContainsKey("CFG_ITBIS")) tipo_item = ComandoAux["CFG_ITBIS"].ToString();
                else tipo_item = "0";
            }
            else if (tasa.Trim()== "!" || tasa.Trim() == "\"" || tasa.Trim() == "#" || tasa.Trim() == "$" || tasa.Trim() == "%")
            {
                // Without ComandoAux entries, only the five symbols "!", "\"", "#", "$" and "%"
                // pass through as the prefix; any other tasa becomes a space.
                this.lcadena = tasa.Trim();
            }
            else
            {
                this.lcadena=" ";
            }

            //Para la cantidad: a partir de la tercera casilla ponemos el entero, la cuarta casillo es un punto y las siguientes 
            //casillas son para ls decimales de modo que tenemos 8=8.000 2=2.000 4.12=4.012

            int IntCantidad = (int)decimal.Truncate(cantidad);
            // Quantity field: six zero-padded integer digits, then the thousandths truncated to
            // three digits, so 3.5 gives "000003" + "500" and 2.05 gives "000002" + "050". A
            // quantity of one million or more widens the field past six digits.
            decim = (int)decimal.Truncate((cantidad - IntCantidad) * 1000);
            cantidades = string.Format("{0:000000}", IntCantidad);
            cantidades += decim.ToString("000");

            //Para el precio: a partir de la primera casilla tenemos el entero, la decima casilla es un punto y las siguientes casillas 
            //son para los decimales

            int IntPrecio = (int)decimal.Truncate(precio);
            // The price keeps eight integer digits and truncated cents: 125.678 gives "00000125" +
            // "67".
            decim = (int)decimal.Truncate((precio - decimal.Truncate(precio)) * 100);
            precios = string.Format("{0:00000000}", IntPrecio);
            precios += decim.ToString("00");

            // With prefix "!", price 125.67 and quantity 3.5, the command so far is
            // "!0000012567000003500".
            lcadena += precios + cantidades;
			// Padding to 37 and then cutting to 36 always leaves exactly 36 characters, so "Cafe"
			// goes out as "Cafe" followed by 32 spaces.
			descripcion = descripcion.Trim().PadRight(37, ' ');
            lcadena += "|"+codigo+"|"+ (descripcion.Length>36?descripcion.Substring(0,36):descripcion);
            port_status = Mi_Enlace.SendCmd(lcadena);

			// A positive discount sends "p-" and a negative one sends "p+", each with the absolute
			// value as at least two integer digits plus truncated cents: 12.5 gives "p-1250" and
			// -3.25 gives "p+0325".
			if(descuento != 0){
				lcadena = descuento>0?"p-":"p+";
				descuento = Math.Abs(descuento);
				IntCantidad = (int)decimal.Truncate(descuento);
				decim = (int)decimal.Truncate((descuento - decimal.Truncate(descuento)) * 100);
				cantidades = string.Format("{0:00}", IntCantidad);
				cantidades += decim.ToString("00");		
				
                lcadena += cantidades;
                port_status = Mi_Enlace.SendCmd(lcadena);
			}
            // When a discount was sent, its result is what is returned, not the item's.
            return port_status;
        }

        public override bool CierreFacturaParcial3085(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            // Delegates to the shared closing routine with an empty footer, just like
            // CierreFacturaParcial.
            return this.CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
        }

        public override bool CierreFacturaParcial(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            return this.CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
        }

        public override bool CierreFacturaParcialInterno(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo, string MensajeFooter)
        {
            int Decimal, Entero;
            string recargos = string.Empty;
            // Discount and surcharge are netted into one command: surcharge 10 and discount 4 send
            // "p#0600", and equal values such as 5 and 5 send "p*0000". If both are zero or less,
            // no adjustment is sent.
            if (descuento > 0 || recargo > 0)
            {
                if (recargo > descuento)
                {
                    lcadena = "p#"; //Recargo
                    recargo -= descuento;
                }
                else
                {
                    lcadena = "p*"; //Descuento
                    recargo = descuento - recargo;
                }

                // The integer part takes at least two digits and the fraction is truncated to
                // cents, so 6.789 becomes "0678".
                Entero = (int)decimal.Truncate(recargo);
                Decimal = (int)decimal.Truncate((recargo - decimal.Truncate(recargo)) * 100);
                recargos = string.Format("{0:00}", Entero);
                recargos += string.Format("{0:00}", Decimal);

                lcadena += recargos;
                port_status = Mi_Enlace.SendCmd(lcadena);
            }
            // "w" is always sent last, but its result is not stored, so the return value reflects
            // the adjustment command or an earlier call.
            lcadena = "w";
            Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }

        public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno, string num_fac,
            string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<string, decimal> formPago)
        {
            // Amounts are turned into strings with the current culture and parsed back with
            // decimal.Parse in CierreFacturaFinalS under the same culture.
            Dictionary<string, string> formPagoS = new Dictionary<string, string>();
            foreach (KeyValuePair<string, decimal> item in formPago)
                formPagoS.Add(item.Key, item.Value.ToString());
            return this.CierreFacturaFinalS(tipo, telef, direc, vendedor, turno, num_fac, caja, sucursal, cajero, totalItems, vuelto, totalPag, formPagoS);
        }

        //Envia los pagos por forma de pago y cierra la factura
        private int CierreFacturaFinalS(int tipo, string telef, string direc, string vendedor, string turno, string num_fac,
            string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<string, string> formPago)
        {
            int Entero, Decimal;
            string montos = string.Empty;
            if (formPago != null)
            {
                // Only these five payment codes are sent, always in this order; any other key in
                // formPago is ignored.
                foreach (string codigoPago in new string[] { "01", "02", "03", "05", "08" })
                {
                    // Null, zero and negative amounts are skipped; a value that is not a number
                    // makes decimal.Parse throw.
                    if (formPago.ContainsKey(codigoPago) && formPago[codigoPago] != null && decimal.Parse(formPago[codigoPago]) > 0)
                    {
                        decimal monto = decimal.Parse(formPago[codigoPago]);
                        // 1234.567 under code "01" is sent as "2" + "01" + "0000001234" + "56":
                        // ten integer digits and truncated cents.
                        Entero = (int)decimal.Truncate(monto);
                        Decimal = (int)decimal.Truncate((monto - Entero) * 100);
                        montos = string.Format("{0:0000000000}", Entero);
                        montos += string.Format("{0:00}", Decimal);
                        port_status = Mi_Enlace.SendCmd("2" + codigoPago + montos);
                        // The first rejected payment stops the loop and throws with the printer
                        // status, so later payments are not sent.
                        if (!port_status) throw new Exception(ObtenerError());
                    }
                }
            }
            // "101" is sent after the payments and then "199". This method returns 1 when the
            // printer accepts the payments and "199", and throws otherwise.
            Mi_Enlace.SendCmd("101");
            port_status = Mi_Enlace.SendCmd("199");
            if (!port_status) throw new Exception(ObtenerError());
            return 1;
        }



        public override bool CierreDevolucion(int tipo, string telef, string direc, string vendedor, string turno, string num_fac,
            string caja, string sucursal, string cajero, string totalItems, string vuelto)
        {
            // Closes a return with "199" alone; no payment commands are sent, and a rejection
            // throws with the printer status.
            lcadena = "199";
            port_status = Mi_Enlace.SendCmd(lcadena);
            if (!port_status) throw new Exception(ObtenerError());
            return true;
        }

        public string quita(string cadena)
        {
            // Returns an empty string whatever the input.
            return string.Empty;
        }

        public override string Modelo2()
        {
            // Sends this fixed command and returns the send result as the text "True" or "False".
            lcadena = "201000000003000";
            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status.ToString();

        }

        /*imprime un encabezado donde le indique que factura va  a devolver*/
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono,
            string Nfact_profit, string fechafact, string serial, string Ndevol, string tipo, string ncf, string ncf_afec, string exonerado, string Nfac_afec)
        {
            // Same layout as the invoice header, except that no AbrirGaveta call is made, "iF0"
            // with the affected ncf follows the ncf command, and lines with the return and
            // affected-invoice data are added.
            try
            {
                Mi_Enlace.CloseFpctrl();

                Mi_Enlace.OpenFpctrl(PuertoImpresora);

                if (cliente.Trim().Length > 40) lcadena = "iS0" + cliente.Trim().Substring(0, 40);
                else lcadena = "iS0" + cliente.Trim();
                port_status = Mi_Enlace.SendCmd(lcadena);

                if (rif.Trim().Length > 11) lcadena = "iR0" + rif.Trim().Substring(0, 11);
                else lcadena = "iR0" + rif.Trim();
                port_status = Mi_Enlace.SendCmd(lcadena);

                if (cliente.Trim().Length > 40)
                {
                    lcadena = "i00" + cliente.Trim().Substring(40, cliente.Trim().Length - 40);
                    port_status = Mi_Enlace.SendCmd(lcadena);
                }

                lcadena = "F" + ncf.Trim();
                port_status = Mi_Enlace.SendCmd(lcadena);

                lcadena = "iF0" + ncf_afec.Trim();
                port_status = Mi_Enlace.SendCmd(lcadena);

                // Se rellena para que sean 10 digitos en el reporte
                string relleno = "";
                // Nfact_profit is left-padded to 10 digits inside the NIF line: "1234" gets six
                // zeros, giving serial + "000000" + "1234". A value longer than 10 makes PadRight
                // throw, which ends up as the printer-status exception.
                relleno = "".PadRight(10 - Nfact_profit.Length, '0');
                if (!direccion.ToLower().Contains("<custom>"))
                {
                    // A long address uses two lines, so the remaining data runs from i03 to i09
                    // instead of i02 to i08.
                    if (direccion.Trim().Length > 40)
                    {
                        lcadena = "i01" + direccion.Trim().Substring(0, 40);
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "i02" + direccion.Trim().Substring(40, direccion.Trim().Length - 40);
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        
                        lcadena = "i03Tlf: " + telefono;
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        
                        lcadena = "i04Devol: " + Ndevol;
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "i05Datos factura afectada: ";
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "i06NIF: " + serial + relleno + Nfact_profit;
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "i07Serial: " + serial;
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        // fechafact must have at least 10 characters; a 16-character value prints
                        // as its first 10, a space, then its last 6.
                        lcadena = "i08Fecha: " + fechafact.Substring(0, 10) + " " + fechafact.Substring(10, fechafact.Length - 10);
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "i09Fact#: " + Nfac_afec;
                        port_status = Mi_Enlace.SendCmd(lcadena);
                    }
                    else
                    {
                        lcadena = "i01" + direccion.Trim();
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "i02Tlf: " + telefono;
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "i03devol: " + Ndevol;
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "i04Datos factura afectada: ";
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "i05NIF: " + serial + relleno + Nfact_profit;
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "i06Serial: " + serial;
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "i07Fecha: " + fechafact.Substring(0, 10) + " " + fechafact.Substring(10, fechafact.Length - 10);
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "i08Fact#: " + Nfac_afec;
                        port_status = Mi_Enlace.SendCmd(lcadena);
                    }
                }
                else
                {
                    // As in the invoice header, the custom XML branch prints only the linea
                    // elements, without the return or affected-invoice data.
                    XDocument documentoXML = XDocument.Parse(direccion);
                    int i = 1;

                    var lineasxml = documentoXML.Element("custom").Descendants("I100").Descendants("linea");
                    if (lineasxml.Count() == 0) lineasxml = documentoXML.Element("custom").Descendants("I101").Descendants("linea");
                    foreach (var linea in lineasxml)
                    {
                        lcadena = "i" + i.ToString("0#") + linea.Value;
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        i++;
                    }
                } 
                
                // Type "3" combined with exonerado "V" is sent as type "5"; other types go out as
                // given.
                if (tipo.Trim().Equals("3") && exonerado.Trim().ToUpper().Equals("V")) tipo = "5";
                lcadena = "/" + tipo.Trim();//XDX, Factura tipo A, B, C o D
                port_status = Mi_Enlace.SendCmd(lcadena);
                
            }
            catch (Exception)
            {
                throw new Exception(ObtenerError());
            }

            if (!port_status) throw new Exception(ObtenerError());
            return port_status;
        }

        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono,
            string Nfact_profit, string fechafact, string serial, string Ndevol)
        {
            return true;
        }

        public override bool RenglonesDevolucion(string tasa, decimal cantidad, decimal precio, string descripcion, 
            string codigo, decimal descuento, Dictionary<string, string> ComandoAux)
        {
                // Return lines reuse the invoice item format, with the same tax prefix rules and
                // per-line "p-"/"p+" discount command.
                port_status = this.RenglonesFactura(tasa, cantidad, precio, descripcion, codigo, descuento, 0, ComandoAux);
            return port_status;
        }

        public override bool DevuelveRenglon(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento)
        {
            int decim;
            string cantidades = string.Empty;
            string precios = string.Empty;
            lcadena = string.Empty;
            // tasa must convert to a decimal under the current culture. Rates 12 and 16 share the
            // first prefix; the four prefixes are the consecutive characters 0xA0 to 0xA3, with
            // 0xA0 used for every unlisted rate.
            decimal TasaDecimal = Convert.ToDecimal(tasa);
            if (TasaDecimal == 12 || TasaDecimal == 16) lcadena = "¡"; //12%
            else if (TasaDecimal == 8) lcadena = "¢";//8%
            else if (TasaDecimal == 22) lcadena = "£"; //22%
            else
            {
                lcadena += (char)Convert.ToInt32("A0", 16);
            }

            //Para la cantidad: a partir de la tercera casilla ponemos el entero, la cuarta casillo es un punto y las siguientes 
            //casillas son para ls decimales de modo que tenemos 8=8.000 2=2.000 4.12=4.012

            if (cantidad < 0) cantidad *= -1;
            // Negative quantities are made positive; this format has only five integer digits plus
            // thousandths, so 2.5 gives "00002500" (eight characters, not nine as in
            // RenglonesFactura).
            int IntCantidad = (int)decimal.Truncate(cantidad);
            decim = (int)decimal.Truncate((cantidad - IntCantidad) * 1000);
            cantidades = string.Format("{0:00000}", IntCantidad);
            cantidades += string.Format("{0:000}", decim);

            //Para el precio: a partir de la primera casilla tenemos el entero, la decima casilla es un punto y las siguientes 
            //casillas son para los decimales

            int IntPrecio = (int)decimal.Truncate(precio);
            decim = (int)decimal.Truncate((precio - decimal.Truncate(precio)) * 100);
            precios = string.Format("{0:00000000}", IntPrecio);
            precios += string.Format("{0:00}", decim);

            lcadena += precios + cantidades;
            descripcion = descripcion.Trim().PadRight(37, ' ');
            // Unlike RenglonesFactura, no "|code|" field comes before the 36-character
            // description, and no discount command is sent.
            lcadena += (descripcion.Length>36?descripcion.Substring(0,36):descripcion);
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }

        public override bool LimpiaBuffer()
        {
            // Sends the single-character command "e" and returns its result.
            lcadena = "e";
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }

        //Anula un documento fiscal
        public override bool AnularFactura()
        {
            // Sends "7" and returns its result; nothing is checked or thrown here.
            lcadena = "7";
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }

        /// <summary>
        /// Capability flags read by the base class; they are constants and send nothing.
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

        public override bool AbreDocumentoNOFiscal()
        {
            // Opening sends "800" with a single space as its text; lines use "800" with their text
            // and the close uses "810", so the three calls must come in that order.
            lcadena = "800 ";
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

        //Obtiene el numero del ultimo Z

        public override string UltimoZ()
        {
            //Leo el comando S1 y lo guardo en un archivo txt

            port_status = Mi_Enlace.UploadReportCmd("S1", "nombreS1.txt");
            // The S1 report is written to nombreS1.txt in the working directory, overwriting any
            // earlier copy, and only its first line is read.
            if (!port_status) throw new Exception(ObtenerError());

            string str = null;

            //Abro el archivo donde esta guardado el comando y leo su contenido
            using (StreamReader sr = new StreamReader("nombreS1.txt"))
            {
                // If the file is empty, ReadLine returns null and the Replace below throws.
                str = sr.ReadLine();
            }

            //Le quito la S que viene de primero en la cadena retornada del archivo txt
            str = str.Replace("S", "");

            //Leo y capturo los números del ultimo Z
            str = str.Substring(101, 4);

            return str;
        }

        //Obtiene el numero de la ultima factura
        public override string UltimaFactura()
        {
            // Same S1 read as UltimoZ; after removing every "S", the eight characters starting at
            // position 71 are returned.
            port_status = Mi_Enlace.UploadReportCmd("S1", "nombreS1.txt");
            if (!port_status) throw new Exception(ObtenerError());

            string str = null;
            using (StreamReader sr = new StreamReader("nombreS1.txt"))
            {
                str = sr.ReadLine();
            }
            str = str.Replace("S", "");

            str = str.Substring(71, 8);

            return str;
        }

        //Obtiene el numero de la ultima nota de crédito (de la impresora fiscal)
        public override string UltimaNC()
        {
            port_status = Mi_Enlace.UploadReportCmd("S1", "nombreS1.txt");
            if (!port_status) throw new Exception(ObtenerError());

            string str = null;
            using (StreamReader sr = new StreamReader("nombreS1.txt"))
            {
                str = sr.ReadLine();
            }

            // Here the cut happens before "S" is removed, so position 46 counts from the raw line,
            // and the result can be shorter than 8 characters.
            str = str.Substring(46, 8).Replace("S", "");

            return str;
        }

        //Obtiene el serial de la impresora
        public override string SerialImpre()
        {
            port_status = Mi_Enlace.UploadReportCmd("S1", "nombreS1.txt");
            if (!port_status) throw new Exception(ObtenerError());

            string str = null;
            using (StreamReader sr = new StreamReader("nombreS1.txt"))
            {
                str = sr.ReadLine();
            }

            // After every "S" is removed, six characters starting at position 116 are returned.
            str = str.Replace("S", "");
            str = str.Substring(116, 6);

            return str;
        }

        //Obtiene el modo (fiscal o no fiscal) de la impresora
        public override string ModoImpre()
        {
            // Uses the S3 report in its own file; two characters at position 92 are returned with
            // no "S" removal.
            port_status = Mi_Enlace.UploadReportCmd("S3", "nombreS3.txt");
            if (!port_status) throw new Exception(ObtenerError());

            string str = null;
            using (StreamReader sr = new StreamReader("nombreS3.txt"))
            {
                str = sr.ReadLine();
            }

            str = str.Substring(92, 2);

            return str;
        }

        //Indica total de dinero de la factura en curso
        public override string TotalFactEnCurso()
        {
            // Reads the S2 report and returns the 13 characters at position 50 as raw text,
            // without converting them to a number.
            port_status = Mi_Enlace.UploadReportCmd("S2", "nombreS2.txt");
            if (!port_status) throw new Exception(ObtenerError());

            string str = null;
            using (StreamReader sr = new StreamReader("nombreS2.txt"))
            {
                str = sr.ReadLine();
            }

            str = str.Substring(50, 13);

            return str;
        }

        //Probar la conexion con la impresora
        public override bool ProbarConexion()
        {
            // Reopens the link on this instance's port and returns CheckFprinter's answer. Only
            // ArgumentNullException and ObjectDisposedException become false; any other exception
            // reaches the caller.
            try
            {
                Mi_Enlace.CloseFpctrl();
                Mi_Enlace.OpenFpctrl(PuertoImpresora);
                return Mi_Enlace.CheckFprinter();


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

        //Muestra una cadena a la cierta cantidad de caracteres por la izquierda
        public string FuncionLeft(string sCadena, int iLongitud)
        {
            // Copies the first iLongitud characters one at a time: "ABCDE" with 3 gives "ABC". A
            // length beyond the string gives an empty string rather than the whole string, and
            // zero or negative lengths also give an empty string.
            string chrLetra = string.Empty;

            //'Verifica que la longitud es válida
            if (iLongitud > sCadena.Length)
            {
                return string.Empty;
            }
            else
            {
                //'Obtiene el numero de caracteres solicitado por la izquierda de la cadena
                for (int iPos = 0; iPos < iLongitud; iPos++)
                {
                    chrLetra += sCadena[iPos].ToString();
                }
                return chrLetra;
            }
        }


        public override bool PermiteRecargoGlobal()
        {
            return true;
        }

        /// <summary>
        /// Sends nothing and always reports success.
        /// </summary>
        public override bool AbrirGaveta()
        {
            return true;
        }

        public override bool RenglonesComentario(string linea)
        {
            // The send result is stored in port_status, but true is returned regardless.
            port_status = Mi_Enlace.SendCmd("@" + linea);
            return true;
        }

        public override bool ManejaComentario()
        {
            return true;
        }

        /// <summary>
        /// Manja el comentario final
        /// </summary>
        /// <returns></returns>
        public override bool ManejaComentarioFinal()
        {
            return false;
        }

        public override string[] MensajeError()
        {
            throw new NotImplementedException();
        }

        public override void imprimeComentarioFinal(string comentario, string vendedor, string turno, string num_fac, string caja, string sucursal, string supervisor, string items)
        {
            throw new NotImplementedException();
        }

        public override bool CierreDevolucionParcial(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo)
        {
            // Nets discount and surcharge exactly like CierreFacturaParcialInterno but sends no
            // "w" afterwards; when both are zero or less nothing is sent and the previous
            // port_status is returned.
            int Decimal, Entero;
            string recargos = string.Empty;
            if (descuento > 0 || recargo > 0)
            {
                if (recargo > descuento)
                {
                    lcadena = "p#"; //Recargo
                    recargo -= descuento;
                }
                else
                {
                    lcadena = "p*"; //Descuento
                    recargo = descuento - recargo;
                }

                Entero = (int)decimal.Truncate(recargo);
                Decimal = (int)decimal.Truncate((recargo - decimal.Truncate(recargo)) * 100);
                recargos = string.Format("{0:00}", Entero);
                recargos += string.Format("{0:00}", Decimal);

                lcadena += recargos;
                port_status = Mi_Enlace.SendCmd(lcadena);
            }
            return port_status;
        }

        /// <summary>
        /// Metodo que permite mstrar el error que tiene la impresora
        /// </summary>
        /// <returns></returns>
        private string ObtenerError()
        {
            // Both tables are rebuilt on each call. After ReadFpStatus, the trimmed Status_Error
            // must be at least 7 characters: the first two are the state code, and the next five,
            // trimmed, are the error code.
            Dictionary<string, string> dicEstado = new Dictionary<string, string>() 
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

            Dictionary<string, string> dicError = new Dictionary<string, string>() 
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
                { "153", "Error en la Apertura del Archivo" }
            };

            Mi_Enlace.ReadFpStatus();
            string Status_Error = Mi_Enlace.Status_Error.Trim();

            string codEstado = Status_Error.Substring(0, 2);
            string codError = Status_Error.Substring(2, 5).Trim();

            string Estado = string.Empty, Error = string.Empty;

            // An unknown code leaves its text null, which concatenates as empty, so the message
            // still shows the raw code.
            dicEstado.TryGetValue(codEstado, out Estado);
            dicError.TryGetValue(codError, out Error);

            // Output looks like "Estado: 04.  En Modo Fiscal y en Espera.  Error: 00.   No hay
            // Error".
            return "Estado: " + codEstado + ".  " + Estado + ".  Error: " + codError + ".   " + Error;
        }

        public override bool ErrorEstatus()
        {
            // Same error table as ObtenerError but without "00", so that code counts as no error.
            Dictionary<string, string> dicError = new Dictionary<string, string>() 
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
                { "153", "Error en la Apertura del Archivo" }
            };

            Mi_Enlace.ReadFpStatus();
            // Here the error code is the third piece of Status_Error split on single spaces, not a
            // fixed-position cut; fewer than three pieces makes the indexing throw.
            string codError = Mi_Enlace.Status_Error.Split(' ')[2];

            // A code found in the table throws ErrorStatusException with its text; any other code,
            // including "00", returns true.
            if (dicError.Keys.Count(clave => clave == codError) > 0) throw new ErrorStatusException(dicError[codError]);
            else return true;
        }

        public override short TipoComentarioRenglon()
        {
            return 1; // por donde imprimir permite comentario
        }
        public override bool ReimprimirFactura(string sNumeroFiscal)
        {
            // The first character is dropped and the next seven kept, so "A0001234" becomes
            // "0001234" and goes out as "RF00012340001234". The input needs at least 8 characters.
            sNumeroFiscal = sNumeroFiscal.Substring(1, 7);
            lcadena = "RF" + sNumeroFiscal + sNumeroFiscal;
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }

        public override bool ReimprimirNotaDeCredito(string sNumeroFiscal)
        {
            // Same trimming as ReimprimirFactura, sent with "RC" and the seven characters
            // repeated.
            sNumeroFiscal = sNumeroFiscal.Substring(1, 7);
            lcadena = "RC" + sNumeroFiscal + sNumeroFiscal;
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }

        /// <summary>
        /// Constant capability answers; they send nothing.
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
            // Three places, matching the thousandths digits written into the quantity fields of
            // the item commands.
            return 3;
        }
        #endregion
    }
}
