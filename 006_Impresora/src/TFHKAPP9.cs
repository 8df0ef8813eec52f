/*
 * Drives a fiscal printer through the Tfhka link: most overrides turn a sale, return, report or
 * status request into short command strings and send them one at a time with SendCmd. Header
 * methods first reopen the port. Line-item methods encode a rate prefix, price, quantity and
 * description as fixed-width digit fields. Closing methods send any net discount or surcharge and
 * then finish the document, and status queries read back an uploaded report file at fixed offsets.
 * One static link is shared by all instances, and the public fields lcadena and port_status keep
 * the last command and its result between calls, so a method that sends nothing returns the
 * previous result.
 */
namespace Impresora
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Text;
    using TFHKADIR;
    using System.Threading;
    using System.Xml.Linq;

    /// <summary>
    /// Impresora TFHKA-VEN-CLA-SPP9
    /// </summary>
    public class TFHKAPP9 : Impresora
    {
        /// <summary>
        /// Puerto de la Impresora
        /// </summary>
        private string puertoImpresora;

        /// <summary>
        /// Scratch buffer for the command being built. Every sending method overwrites it, and the
        /// line-item methods store the rate prefix here first and then append the numeric fields.
        /// </summary>
        public string lcadena;

        /// <summary>
        /// Result of the most recent SendCmd or UploadReportCmd. A method whose branch sends
        /// nothing returns this stored value, so it can reflect an earlier command.
        /// </summary>
        public bool port_status;

        /// <summary>
        /// Enlace de comunicacion con la impresora
        /// </summary>
        public static Tfhka Mi_Enlace;
        
        /// <summary>
        /// Uses COM1 for both the stored port name and the link. Because Mi_Enlace is static,
        /// constructing any instance replaces the link used by every other instance, while each
        /// instance keeps its own PuertoImpresora.
        /// </summary>
        public TFHKAPP9()
        {
            this.PuertoImpresora = "COM1";
            Mi_Enlace = new Tfhka("COM1");
        }

        /// <summary>
        /// Same as the default constructor, but with a port name from the caller. The header
        /// methods and ProbarConexion reopen the link on this stored name.
        /// </summary>
        public TFHKAPP9(String Puerto)
        {
            this.PuertoImpresora = Puerto;
            Mi_Enlace = new Tfhka(Puerto);
        }

        /// <summary>
        /// Obtiene o establece el puerto del dispositivo
        /// </summary>
        public string PuertoImpresora
        {
            get { return this.puertoImpresora; }
            // Setting this does not rebuild the link. The new name takes effect the next time a
            // header method or ProbarConexion closes and reopens the port.
            set { this.puertoImpresora = value; }
        }

        public override string Modelo()
        {
            return "TFHKVENACLASPP9";
        }

        public override string Modelo2()
        {
            // Sends one fixed command and returns the send result as the text "True" or "False",
            // not as a model name. It also overwrites lcadena and port_status.
            this.lcadena = "201000000003000";
            this.port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status.ToString();        }

        public override bool ReporteZ()
        {
            this.port_status = Mi_Enlace.SendCmd("I0Z");
            // Blocks the calling thread for 40000 ms, which is 40 seconds, after sending and
            // before returning the send result. A failed send still waits the full time.
            System.Threading.Thread.Sleep(40000);
            return this.port_status;
        }

        public override bool ReporteX()
        {
        	// Unlike ReporteZ, this returns as soon as the command has been sent, with no wait.
        	this.port_status = Mi_Enlace.SendCmd("I0X");
            return this.port_status;
        }

        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit)
        {
            // Every header first closes and reopens the shared link on this instance's
            // PuertoImpresora, so each document starts a fresh port session. Only the result of
            // the last command sent is returned, because each send overwrites port_status.
            string comentario = "";

            //Se cierra el puerto de la impreoera
            Mi_Enlace.CloseFpctrl();
            //Se abre el puerto de la impresora
            Mi_Enlace.OpenFpctrl(this.PuertoImpresora);

            // If direccion contains "<custom>" in any letter case, the XML layout below is used
            // instead, and cliente, rif, telefono and Nfact_profit are not used there.
            if (!direccion.ToLower().Contains("<custom>".ToLower()))
            {
                // A name over 30 characters is split: the first 30 go on the "iS*" line and the
                // rest on line i01, which moves every later numbered line down by one. For
                // example, a 45-character name is sent as 30 characters plus 15.
                if (cliente.Length > 30)
                {
                    comentario = cliente.Substring(0, 30);
                    lcadena = "iS*" + comentario;
                    port_status = Mi_Enlace.SendCmd(lcadena);
                    
                    lcadena = "i01" + cliente.Substring(30, cliente.Length - 30);
                    port_status = Mi_Enlace.SendCmd(lcadena);
                    lcadena = "iR*" + rif;
                    port_status = Mi_Enlace.SendCmd(lcadena);
                    // The Dirc line carries the whole address. When the address is longer than 34
                    // characters, the text from index 34 onward is also sent as the next numbered
                    // line, so a 50-character address adds a line of 16 characters.
                    lcadena = "i02Dirc: " + direccion;
                    port_status = Mi_Enlace.SendCmd(lcadena);
                    if (direccion.Length > 34)
                    {
                        // Substring(34, Length - 34) takes everything after the first 34
                        // characters, so this line is never empty inside this branch.
                        lcadena = "i03" + direccion.Substring(34, direccion.Length - 34);
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        lcadena = "i04Tlf: " + telefono;
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        lcadena = "i05Numero: " + Nfact_profit;
                        port_status = Mi_Enlace.SendCmd(lcadena);
                    }
                    else
                    {
                        lcadena = "i03Tlf: " + telefono;
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        lcadena = "i04Numero: " + Nfact_profit;
                        port_status = Mi_Enlace.SendCmd(lcadena);
                    }
                }
                else
                {
                    // Short-name layout: there is no continuation line, so the address takes i01
                    // and the later lines move up by one.
                    lcadena = "iS*" + cliente;
                    port_status = Mi_Enlace.SendCmd(lcadena);
                    lcadena = "iR*" + rif;
                    port_status = Mi_Enlace.SendCmd(lcadena);
                    lcadena = "i01Dirc: " + direccion;
                    port_status = Mi_Enlace.SendCmd(lcadena);
                    if (direccion.Length > 34)
                    {
                        lcadena = "i02" + direccion.Substring(34, direccion.Length - 34);
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        lcadena = "i03Tlf: " + telefono;
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        lcadena = "i04Numero: " + Nfact_profit;
                        port_status = Mi_Enlace.SendCmd(lcadena);
                    }
                    else
                    {
                        lcadena = "i05Tlf: " + telefono;
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        lcadena = "i06Numero: " + Nfact_profit;
                        port_status = Mi_Enlace.SendCmd(lcadena);
                    }
                }
            }
            else
            {                
                // XDocument.Parse throws on malformed XML. The root element must be named
                // "custom", or Element returns null and the foreach throws. Only "linea" elements
                // below "I109" are read, in document order.
                System.Xml.Linq.XDocument xml = System.Xml.Linq.XDocument.Parse(direccion);
                // cont counts every linea; conti numbers only the lines that are neither the name
                // nor the rif.
                int cont = 1;
                int conti = 1;
                foreach (System.Xml.Linq.XElement elemento in xml.Element("custom").Descendants("I109").Descendants("linea"))
                {
                    // The first linea fills the "iS*" line and the third fills the "iR*" line;
                    // every other one becomes a numbered line. With five lineas the commands are
                    // iS*, i01, iR*, i02, i03, because the "0#" format pads conti to two digits.
                    if (cont == 1)
                    {
                        lcadena = "iS*" + elemento.Value;
                    }
                    else if (cont == 3)
                    {
                        lcadena = "iR*" + elemento.Value;
                    }
                    else
                    {
                        lcadena = "i" + conti.ToString("0#") + elemento.Value;
                        conti++;
                    }
                   // Each linea is sent as soon as it is built. A failure is replaced by the next
                   // result, so only the last linea decides the return value.
                   port_status =  Mi_Enlace.SendCmd(lcadena);
                    cont++;
                }
            }

            // If the custom XML has no linea elements, nothing is sent and the previous
            // port_status is returned.
            return this.port_status;
        }

        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string tipo, string ncf, string exonerado)
        {
            return true;
        }


        /// <summary>
        /// metodo para imprimir encabezado de la devolución
        /// </summary>
        /// <param name="cliente">nombre del cliente</param>
        /// <param name="rif">rif o cedula del cliente</param>
        /// <param name="direccion">dirección del cliente en el encabezado</param>
        /// <param name="telefono">teléfono del cliente que se imprime en el encabezado</param>
        /// <param name="Nfact_profit">número de la factura</param>
        /// <param name="fechafact">fecha de la factura</param>
        /// <param name="serial">serial de la impresora fiscal</param>
        /// <param name="Ndevol">numero de la devolución en profit</param>
        /// <returns></returns>
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono,
                                                  string Nfact_profit, string fechafact, string serial, string Ndevol)
        {
            //Se cierra el puerto de la impreoera
            Mi_Enlace.CloseFpctrl();
            //Se abre el puerto de la impresora
            Mi_Enlace.OpenFpctrl(this.PuertoImpresora);

            // Uses the same name, rif and address layout as EncabezadoFactura, including the
            // splits at 30 and 34 characters and the XML branch. After the phone line it adds the
            // printer serial, the invoice number, the return number and the invoice date.
            if (!direccion.ToLower().Contains("<custom>".ToLower()))
            {
                if (cliente.Length > 30)
                {
                    // The name is split at 30 characters in the same way as in the invoice header,
                    // so the address starts on i02 here.
                    lcadena = "iS*" + cliente.Substring(0, 30);
                    port_status = Mi_Enlace.SendCmd(lcadena);
                    lcadena = "i01" + cliente.Substring(30, cliente.Length - 30);
                    port_status = Mi_Enlace.SendCmd(lcadena);
                    
                    lcadena = "iR*" + rif;
                    port_status = Mi_Enlace.SendCmd(lcadena);
                    lcadena = "i02Dirc: " + direccion;
                    port_status = Mi_Enlace.SendCmd(lcadena);
                    if (direccion.Length > 34)
                    {
                        lcadena = "i03" + direccion.Substring(34, direccion.Length - 34);
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        lcadena = "i04Tlf: " + telefono;
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        // serial, Nfact_profit and Ndevol are trimmed before sending, so
                        // surrounding whitespace from the caller is removed from those lines.
                        lcadena = "iI*" + serial.Trim();
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        lcadena = "iF*" + Nfact_profit.Trim();
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        lcadena = "i05Dev: " + Ndevol.Trim();
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        // fechafact must have at least 10 characters, or Substring throws. A space
                        // is inserted after the tenth character: a 15-character value becomes its
                        // first 10 characters, a space, and then its last 5.
                        lcadena = "iD*" + fechafact.Substring(0, 10) + " " + fechafact.Substring(10, fechafact.Length - 10);
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        
                    }
                    else
                    {
                        lcadena = "i03Tlf: " + telefono;
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        lcadena = "iI*" + serial.Trim();
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        lcadena = "iF*" + Nfact_profit.Trim();
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        lcadena = "i04Dev: " + Ndevol.Trim();
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        lcadena = "iD*" + fechafact.Substring(0, 10) + " " + fechafact.Substring(10, fechafact.Length - 10);
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        
                    }
                }
                else
                {
                    lcadena = "iS*" + cliente;
                    port_status = Mi_Enlace.SendCmd(lcadena);
                    lcadena = "iR*" + rif;
                    port_status = Mi_Enlace.SendCmd(lcadena);
                    lcadena = "i01Dirc: " + direccion;
                    port_status = Mi_Enlace.SendCmd(lcadena);
                    // Here the tail after 34 characters takes i02, so the phone and return number
                    // move to i03 and i04.
                    if (direccion.Length > 34)
                    {
                        lcadena = "i02" + direccion.Substring(34, direccion.Length - 34);
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        lcadena = "i03Tlf: " + telefono;
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        lcadena = "iI*" + serial.Trim();
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        lcadena = "iF*" + Nfact_profit.Trim();
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        lcadena = "i04Dev: " + Ndevol.Trim();
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        lcadena = "iD*" + fechafact.Substring(0, 10) + " " + fechafact.Substring(10, fechafact.Length - 10);
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        
                    }
                    else
                    {
                        // With a short name and a short address, the phone goes on i02 and the
                        // return number on i03.
                        lcadena = "i02Tlf: " + telefono;
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        lcadena = "iI*" + serial.Trim();
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        lcadena = "iF*" + Nfact_profit.Trim();
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        lcadena = "i03Dev: " + Ndevol.Trim();
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        lcadena = "iD*" + fechafact.Substring(0, 10) + " " + fechafact.Substring(10, fechafact.Length - 10);
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        
                    }
                }
            }
            else
            {
                // This custom XML layout is identical to the invoice header: first linea to iS*,
                // third to iR*, the rest numbered from i01. No serial, invoice or date lines are
                // added on this path.
                System.Xml.Linq.XDocument xml = System.Xml.Linq.XDocument.Parse(direccion);
                int cont = 1;
                int conti = 1;
                foreach (System.Xml.Linq.XElement elemento in xml.Element("custom").Descendants("I109").Descendants("linea"))
                {
                    if (cont == 1)
                    {
                        lcadena = "iS*" + elemento.Value;
                    }
                    else if (cont == 3)
                    {
                        lcadena = "iR*" + elemento.Value;
                    }
                    else
                    {
                        lcadena = "i" + conti.ToString("0#") + elemento.Value;
                        conti++;
                    }

                   port_status =  Mi_Enlace.SendCmd(lcadena);
                    cont++;
                }
            }
            // As in EncabezadoFactura, only the last command's result is returned.
            return this.port_status;
        }


        
        

        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono,
                                                  string Nfact_profit, string fechafact, string serial, string Ndevol, string tipo, string ncf, string ncf_afec, string exonerado, string Nfac_afec)
        {
            return true;
        }

        /// <summary>
        /// Para imprimir renglones de una factura normal
        /// </summary>
        /// <param name="tasa"> debe contener el valor de la tasa que se imprime</param>
        /// <param name="cantidad">cantidad de items que se imprime</param>
        /// <param name="precio">precio del renglon</param>
        /// <param name="descripcion">corresponde a la descripción del item </param>
        /// <param name="codigo"> corresponde al código del item</param>
        /// <param name="descuento">es el descuento que se aplica al renglon</param>
        /// <returns></returns>
        public override bool RenglonesFactura(string tasa, decimal cantidad, decimal precio, string descripcion,
                                              string codigo, decimal descuento, decimal montoDescuento,
                                              Dictionary<string, string> ComandoAux)
        {
            // Builds one sale line as a single command made of the rate prefix, the price field,
            // the quantity field and a 36-character description. A positive line discount is then
            // sent as a second "p-" command.
            string Stotal = "00000000";
            string Stotal2 = "0000000000";
            decimal total = 0;
            double monto = 0;
            string desc = "0000";

            int lx = 0;
            int lx2 = 0;
            string lcad = string.Empty;
            string lcad2 = string.Empty;
                
            decimal UTASA;
            int FLAGa = 2;
            int Num_entero3;
            int TAM_A = 10;
            int TAM_B = 8;
            int FLAG5 = 0;
            int FLAG6 = 2;
            int num_nivel;
            long y;
            string Cant3 = "";
            string Cant4 = "";
            System.Text.StringBuilder Nivel2 = new StringBuilder("");
            System.Text.StringBuilder Nivel3 = new StringBuilder("");
            System.Text.StringBuilder Nivel4 = new StringBuilder("");

            //nivelado para credito fiscal y nueva unidades de medida
            if (ComandoAux.Count > 0)
            {
                // A non-empty ComandoAux overrides the rate logic. Its TASA entry is used verbatim
                // as the prefix, or a single space if it is absent, and FLAG1 sets the number of
                // price decimals. Convert.ToInt32 throws if FLAG1 is not numeric, and the tasa
                // argument is then ignored.
                if (ComandoAux.ContainsKey("TASA"))
                {
                    lcadena = ComandoAux["TASA"].ToString();
                }
                else
                {
                    lcadena = " ";
                }
                if (ComandoAux.ContainsKey("FLAG1"))
                {
                    FLAGa = System.Convert.ToInt32(ComandoAux["FLAG1"].ToString());
                }
            }
            else
            {
                // Without ComandoAux, a numeric tasa of 12 or 16 maps to "!", 8 maps to a double
                // quote and 22 maps to "#". Any other number, or text that does not parse, gives a
                // single space. Text that already is one of those three prefix characters passes
                // through trimmed.
                if (decimal.TryParse(tasa, out UTASA))
                {
                    if (UTASA == 12 || UTASA == 16)
                        lcadena = "!";
                    else if (UTASA == 8)
                        lcadena = "\"";
                    else if (UTASA == 22)
                        lcadena = "#";
                    else// si se desea cambiar la tas de no impoonible cambiar el valor por defecto a 0
                        lcadena = " ";
                }
                else if (tasa.Trim() == "!" || tasa.Trim() == "\"" || tasa.Trim() == "#")
                {
                    lcadena = tasa.Trim();
                }
                else//asume la tasa no imponible
                    lcadena = " ";
            }

            num_nivel = 3; //numero de decimales que tendra la cantidad del reglon.
            // FLAG1 = 3 widens both fields: the quantity to 17 digits and the price to 16 digits
            // with 2 decimals. Any other value keeps the 8-digit quantity and 10-digit price and
            // uses FLAGa as the number of price decimals, so 0 sends whole units only.
            if (FLAGa == 3)
            {
                TAM_A = 16;
                TAM_B = 17;
                FLAG6 = 2;
                Cant3 = "";
                Cant4 = "";
            }
            else
            {
                TAM_A = 10;
                TAM_B = 8;
                FLAG6 = FLAGa;
                Cant3 = "";
                Cant4 = "";
            }
            // Num_entero3 becomes 1000 here, a 1 followed by num_nivel zeros, which scales the
            // fraction to three digits. For example, cantidad 2.5 gives y = 2 and FLAG5 = 500.
            Num_entero3 = int.Parse("1" + "".PadRight(num_nivel, '0'));
            y = (long)decimal.Truncate(cantidad);
            FLAG5 = (int)decimal.Truncate((cantidad - (decimal)y) * (decimal)Num_entero3);
            // Zero padding on the left makes the integer part plus three decimals fill TAM_B
            // digits. For 2.5 that is 8 - (1 + 3) = 4 zeros, giving "00002500". If the integer
            // part is too long for the field, the pad count goes negative and PadLeft throws.
            Nivel3.Append("".PadLeft(TAM_B - (System.Convert.ToString(y).Trim().Length + num_nivel), '0'));
            Nivel3.Append(System.Convert.ToString(y).Trim());
            // A fraction below 0.001 truncates to 0 and is written as "000". A short nonzero
            // fraction is padded on the left, so 2.05 gives FLAG5 = 50 and the decimals "050".
            if (FLAG5 == 0)
            {
                Nivel4.Append("".PadRight(num_nivel, '0'));
            }
            else
            {
                Nivel4.Append("".PadLeft(num_nivel - System.Convert.ToString(FLAG5).Trim().Length, '0'));
                Nivel4.Append(System.Convert.ToString(FLAG5).Trim());
            }
            Nivel2.Append(Nivel4);
            lcad = Cant4 + Nivel3.ToString() + Nivel2.ToString();

            // The three builders are emptied so the price field can be assembled in them from
            // scratch.
            Nivel3.Length = 0;
            Nivel3.Capacity = 0;
            Nivel2.Length = 0;
            Nivel2.Capacity = 0;
            Nivel4.Length = 0;
            Nivel4.Capacity = 0;

            // The price uses the same scheme with FLAG6 decimals. With FLAG6 = 2, precio 12.34
            // gives Num_entero3 = 100, y = 12 and FLAG5 = 34, with 10 - (2 + 2) = 6 zeros of
            // padding, so the field is "0000001234".
            Num_entero3 = int.Parse("1" + "".PadRight(FLAG6, '0'));
            y = (long)decimal.Truncate(precio);
            FLAG5 = (int)decimal.Truncate((precio - (decimal)y) * (decimal)Num_entero3);
            Nivel3.Append("".PadLeft(TAM_A - (System.Convert.ToString(y).Trim().Length + FLAG6), '0'));
            Nivel3.Append(System.Convert.ToString(y).Trim());
            // With no price decimals only the integer digits are written, and the fraction of the
            // price is dropped.
            if (FLAG6 == 0)
            {
                Nivel4.Append("");
            }
            else
            {
                if (FLAG5 == 0)
                {
                    Nivel4.Append("".PadRight(FLAG6, '0'));
                }
                else
                {
                    Nivel4.Append("".PadLeft(FLAG6 - System.Convert.ToString(FLAG5).Trim().Length, '0'));
                    Nivel4.Append(System.Convert.ToString(FLAG5).Trim());
                }
            }
            Nivel2.Append(Nivel4);
            lcad2 = Cant3 + Nivel3.ToString() + Nivel2.ToString();
            total = cantidad * 1000;
            Stotal = Stotal + total.ToString();
            Stotal2 = Stotal2 + monto.ToString();
            // Padding to 37 and then cutting to 36 makes the description exactly 36 characters,
            // whatever its original length.
            descripcion = descripcion.Trim().PadRight(37,' ');
            // The price comes before the quantity. With the examples above and a rate of 12, the
            // command is "!" + "0000001234" + "00002500" + the 36-character description.
            lcadena = lcadena + lcad2 + lcad + (descripcion.Length > 36 ? descripcion.Substring(0, 36) : descripcion);
            port_status = Mi_Enlace.SendCmd(lcadena);
            // A positive discount sends "p-" followed by its integer part and its first two
            // decimals, each at least two digits: 5.5 gives "p-0550" and 12.345 gives "p-1234". A
            // discount of 100 or more gives a longer integer part, such as "p-10000". The method
            // then returns only this command's result.
            if (descuento > 0)
            {
                lx = (int)decimal.Truncate(descuento);
                lx2 = (int)decimal.Truncate((descuento - (decimal)lx) * 100);
                lcad = string.Format("{0:00}", lx);
                lcad += string.Format("{0:00}", lx2);
                descuento = descuento * 100;
                desc = descuento.ToString();
                desc = "0000" + desc;
                lcadena = "p-";
                lcadena += lcad;
                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            return this.port_status;
        }

        
        /// <summary>
        /// A return line with the same field widths, examples and discount command as
        /// RenglonesFactura. Only the rate prefixes differ: "d1" for 12 or 16, "d2" for 8, "d3" for
        /// 22, and "d0" for any other rate, for text that does not parse, or for a ComandoAux
        /// without TASA.
        /// </summary>
        public override bool RenglonesDevolucion(string tasa, decimal cantidad, decimal precio, string descripcion,
                                                 string codigo, decimal descuento, Dictionary<string, string> ComandoAux)
        {
            string Stotal = "00000000";
            string Stotal2 = "0000000000";
            decimal total = 0;
            double monto = 0;
            string desc = "0000";

            int lx = 0;
            int lx2 = 0;
            string lcad = string.Empty;
            string lcad2 = string.Empty;

            decimal UTASA;
            int FLAGa = 2;
            int Num_entero3;
            int TAM_A = 10;
            int TAM_B = 8;
            int FLAG5 = 0;
            int FLAG6 = 2;
            int num_nivel;
            long y;
            string Cant3 = "";
            string Cant4 = "";
            System.Text.StringBuilder Nivel2 = new StringBuilder("");
            System.Text.StringBuilder Nivel3 = new StringBuilder("");
            System.Text.StringBuilder Nivel4 = new StringBuilder("");

            //nivelado para credito fiscal y nueva unidades de medida
            if (ComandoAux.Count > 0)
            {
                if (ComandoAux.ContainsKey("TASA"))
                {
                    lcadena = ComandoAux["TASA"].ToString();
                }
                else
                {
                    lcadena = "d0";
                }
                if (ComandoAux.ContainsKey("FLAG1"))
                {
                    FLAGa = System.Convert.ToInt32(ComandoAux["FLAG1"].ToString());
                }
            }
            else
            {
                if (decimal.TryParse(tasa, out UTASA))
                {
                    if (UTASA == 12 || UTASA == 16)
                        lcadena = "d1";
                    else if (UTASA == 8)
                        lcadena = "d2";
                    else if (UTASA == 22)
                        lcadena = "d3";
                    else// si se desea cambiar la tas de no impoonible cambiar el valor por defecto a 0
                        lcadena = "d0";
                }
                else if (tasa.Trim() == "d1" || tasa.Trim() == "d2" || tasa.Trim() == "d3")
                {
                    // Text that is already "d1", "d2" or "d3" is used as the prefix after
                    // trimming.
                    lcadena = tasa.Trim();
                }
                else//asume la tasa no imponible
                    lcadena = "d0";
            }

            num_nivel = 3; //numero de decimales que tendra la cantidad del reglon.
            // FLAG1 from ComandoAux widens the fields here exactly as it does for sale lines.
            if (FLAGa == 3)
            {
                TAM_A = 16;
                TAM_B = 17;
                FLAG6 = 2;
                Cant3 = "";
                Cant4 = "";
            }
            else
            {
                TAM_A = 10;
                TAM_B = 8;
                FLAG6 = FLAGa;
                Cant3 = "";
                Cant4 = "";
            }
            Num_entero3 = int.Parse("1" + "".PadRight(num_nivel, '0'));
            y = (long)decimal.Truncate(cantidad);
            FLAG5 = (int)decimal.Truncate((cantidad - (decimal)y) * (decimal)Num_entero3);
            Nivel3.Append("".PadLeft(TAM_B - (System.Convert.ToString(y).Trim().Length + num_nivel), '0'));
            Nivel3.Append(System.Convert.ToString(y).Trim());
            if (FLAG5 == 0)
            {
                Nivel4.Append("".PadRight(num_nivel, '0'));
            }
            else
            {
                Nivel4.Append("".PadLeft(num_nivel - System.Convert.ToString(FLAG5).Trim().Length, '0'));
                Nivel4.Append(System.Convert.ToString(FLAG5).Trim());
            }
            Nivel2.Append(Nivel4);
            lcad = Cant4 + Nivel3.ToString() + Nivel2.ToString();

            Nivel3.Length = 0;
            Nivel3.Capacity = 0;
            Nivel2.Length = 0;
            Nivel2.Capacity = 0;
            Nivel4.Length = 0;
            Nivel4.Capacity = 0;

            Num_entero3 = int.Parse("1" + "".PadRight(FLAG6, '0'));
            y = (long)decimal.Truncate(precio);
            FLAG5 = (int)decimal.Truncate((precio - (decimal)y) * (decimal)Num_entero3);
            Nivel3.Append("".PadLeft(TAM_A - (System.Convert.ToString(y).Trim().Length + FLAG6), '0'));
            Nivel3.Append(System.Convert.ToString(y).Trim());
            if (FLAG6 == 0)
            {
                Nivel4.Append("");
            }
            else
            {
                if (FLAG5 == 0)
                {
                    Nivel4.Append("".PadRight(FLAG6, '0'));
                }
                else
                {
                    Nivel4.Append("".PadLeft(FLAG6 - System.Convert.ToString(FLAG5).Trim().Length, '0'));
                    Nivel4.Append(System.Convert.ToString(FLAG5).Trim());
                }
            }
            Nivel2.Append(Nivel4);
            lcad2 = Cant3 + Nivel3.ToString() + Nivel2.ToString();
            total = cantidad * 1000;
            Stotal = Stotal + total.ToString();
            Stotal2 = Stotal2 + monto.ToString();
            descripcion = descripcion.Trim().PadRight(37, ' ');
            // The result is one command: prefix, price field, quantity field and exactly 36
            // description characters.
            lcadena = lcadena + lcad2 + lcad + (descripcion.Length > 36 ? descripcion.Substring(0, 36) : descripcion);
            port_status = Mi_Enlace.SendCmd(lcadena);
            // As for sale lines, the discount is sent as "p-" with two integer and two decimal
            // digits, and its result replaces the line's result.
            if (descuento > 0)
            {
                lx = (int)decimal.Truncate(descuento);
                lx2 = (int)decimal.Truncate((descuento - (decimal)lx) * 100);
                lcad = string.Format("{0:00}", lx);
                lcad += string.Format("{0:00}", lx2);
                

                descuento = descuento * 100;
                desc = descuento.ToString();
                desc = "0000" + desc;
                lcadena = "p-";
                lcadena += lcad;
                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            return this.port_status;
        }

        /// <summary>
        /// metodo para imprimir renglones de una devolución
        /// </summary>
        /// <param name="tasa">el valor de la tasa del item</param>
        /// <param name="cantidad">la cantidad que se del item</param>
        /// <param name="precio">el precio unitario previo al descuento</param>
        /// <param name="descripcion">la descripcion del item</param>
        /// <param name="codigo">el codigo del item</param>
        /// <param name="descuento">el descuento del item </param>
        /// <returns></returns>
        public override bool DevuelveRenglon(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento)
        {
            string Stotal = "0000000000";
            string Stotal2 = "00000000";
            int entero = 0;
            double monto = 0;
            string desc = "0000";
            string lcad = string.Empty;
            string lcad2 = string.Empty;
            // Clears lcadena so the rate prefix below starts from empty. This path uses
            // single-character prefixes instead of the "d" codes and sends a single command, with
            // no discount step.
            this.lcadena = string.Empty;

            // A negative quantity is made positive, so a returned quantity can be passed with
            // either sign.
            if (cantidad < 0)
                cantidad = cantidad * -1;
            // Convert.ToDecimal parses tasa using the current culture and throws on non-numeric
            // text, unlike the TryParse fallback in the other line methods.
            decimal utasa = Convert.ToDecimal(tasa);

            // Rates of 12 or 16, 8 and 22 select the three prefix characters shown; any other rate
            // uses the character with code 0xA0, which is 160.
            if (utasa == 12 || utasa == 16)
                this.lcadena = "¡";
            else if (utasa == 8)
                this.lcadena = "¢";
            else if (utasa == 22)
                this.lcadena = "£";
            else
                this.lcadena = this.lcadena + (char)Convert.ToInt32("A0", 16);

            int ent; int dec;

            // The quantity takes five integer digits and three truncated decimals, and the price
            // takes seven integer digits and two. For example, cantidad 1.5 gives "00001500" and
            // precio 10.25 gives "000001025". These formats pad but never cut, so a larger integer
            // makes its field longer.
            ent = (int)decimal.Truncate(cantidad);
            dec = (int)decimal.Truncate((cantidad - ent) * 1000);
            lcad = string.Format("{0:00000}", ent);
            lcad += string.Format("{0:000}", dec);

            ent = (int)decimal.Truncate(precio);
            dec = (int)decimal.Truncate((precio - ent) * 100);
            lcad2 = string.Format("{0:0000000}", ent);
            lcad2 += string.Format("{0:00}", dec);

            entero = 0;
            monto = 0;
            Stotal = Stotal + entero.ToString();
            Stotal2 = Stotal2 + monto.ToString();
            // The layout is rate, then price, then a literal "0", then quantity, then the trimmed
            // description, capped at 120 characters.
            lcadena = lcadena + lcad2 + "0" + lcad + (descripcion.Trim().Length > 120 ? descripcion.Trim().Substring(0, 120) : descripcion.Trim());
            port_status = Mi_Enlace.SendCmd(lcadena);
            
            return this.port_status;
        }

        /// <summary>
        /// cierre de la factura toda la venta en monto
        /// </summary>
        /// <param name="descuento">descuento total</param>
        /// <param name="recargo">recargo total</param>
        /// <param name="montoDdescuento">monto del descuento total</param>
        /// <param name="montoRecargo">monto del recargo</param>
        /// <returns></returns>
        public override bool CierreFacturaParcial3085(decimal descuento, decimal recargo, decimal montoDdescuento,
                                                      decimal montoRecargo)
        {
            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
        }

        /// <summary>
        /// cierre de la factura toda la venta en monto
        /// </summary>
        /// <param name="descuento">descuento total</param>
        /// <param name="recargo">recargo total</param>
        /// <param name="montoDdescuento">monto del descuento total</param>
        /// <param name="montoRecargo">monto del recargo</param>
        /// <returns></returns>
        public override bool CierreFacturaParcial(decimal descuento, decimal recargo, decimal montoDdescuento,
                                                      decimal montoRecargo)
        {
            // Delegates with an empty footer, so only the net discount or surcharge, if there is
            // one, is sent.
            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
        }

        /// <summary>
        /// Sends "3" and then one net adjustment when either percentage is positive, plus two
        /// footer lines when asked. If neither percentage is positive and no footer is requested,
        /// nothing is sent and the previous port_status is returned.
        /// </summary>
        public override bool CierreFacturaParcialInterno(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo, string MensajeFooter)
        {
            int recarg = 0;
            int recarg2 = 0;
            string descuent = string.Empty;

            if (descuento > 0 || recargo > 0)
            {
                this.lcadena = "3";
                this.port_status = Mi_Enlace.SendCmd(lcadena);

                // el descuento y el recargo se comparan para saber el signo del monto a mandar 
                //la impresora fiscal toma el mas positivo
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
        
                // The net value is kept in recargo. For example, descuento 10 and recargo 2.5 give
                // "p-" with 7.5, which is encoded as "07" + "50", so the command is "p-0750".
                // Equal positive values send "p-0000".
                recarg = (int)decimal.Truncate(recargo);
                recarg2 = (int)decimal.Truncate((recargo - recarg) * 100);
                descuent = string.Format("{0:00}", recarg);
                descuent += string.Format("{0:00}", recarg2);
                
                string men = "0000";
                recargo = recargo * 100;
                men = recargo.ToString();
                men = "0000" + men;
                lcadena += descuent;
                // The result of the "3" command is overwritten here, so only the adjustment's
                // result is returned.
                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            // mensaje final
            if (MensajeFooter.Equals("DECRETO3085"))
            {
                // Only the exact, case-sensitive footer "DECRETO3085" adds these two lines on i00
                // and i01. They are sent whether or not an adjustment was sent.
                this.lcadena = "i00SE APLICARA REBAJA DEL I.V.A.";
                port_status = Mi_Enlace.SendCmd(lcadena);
                this.lcadena = "i01SEGUN DECRETO 3.085/G.0.41.239";
                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            return port_status;
        }


        public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno,
                                               string num_fac, string caja, string sucursal, string cajero,
                                               string totalItems, string vuelto, decimal totalPag, Dictionary<string, decimal> formPago)
        {
            // Closing sends "w", then "3", then "101" in that order. The method returns 1 only if
            // "3" and "101" succeeded.
            lcadena = "w";
            port_status = Mi_Enlace.SendCmd(lcadena);
            lcadena = "3";
            port_status = Mi_Enlace.SendCmd(lcadena);
            lcadena = "101";
            port_status = Mi_Enlace.SendCmd(lcadena) && port_status;
            return port_status ? 1 : 0;
        }

        public override bool CierreDevolucion(int tipo, string telef, string direc, string vendedor, string turno,
                                              string num_fac, string caja, string sucursal, string cajero,
                                              string totalItems, string vuelto)
        {
            // A return closes with "3" and then "101", without the "w" that CierreFacturaFinal
            // sends first. It reports true only if both succeeded.
            lcadena = "3";
            port_status = Mi_Enlace.SendCmd(lcadena);
            lcadena = "101";
            port_status = Mi_Enlace.SendCmd(lcadena) && port_status;
            return port_status;
        }

        public string quita(string cadena)
        {
            return string.Empty;
        }

        public override bool LimpiaBuffer()
        {
            // Sends the single command "e" and returns its result; nothing is read back.
            lcadena = "e";
            port_status = Mi_Enlace.SendCmd(lcadena);
            return this.port_status;
        }

        public override bool AnularFactura()
        {
            // Sends the single command "7" to cancel and returns only whether the send succeeded.
            lcadena = "7";
            port_status = Mi_Enlace.SendCmd(lcadena);
            return this.port_status;
        }


        //Documento no fiscal por profit
        public override bool AbreDocumentoNOFiscal()
        {
            // The opening is just a first "800" line with fixed text. RenglonDocumentoNOFiscal
            // sends each further line with the same prefix, and CierreDocumentoNOFiscal sends its
            // line with "810".
            lcadena = "800" + "Documento No Fiscal";
            port_status = Mi_Enlace.SendCmd(lcadena);
            return this.port_status;
        }




        public override bool RenglonDocumentoNOFiscal(string linea)
        {
            lcadena = "800" + linea;
            port_status = Mi_Enlace.SendCmd(lcadena);
            return this.port_status;
        }

        public override bool CierreDocumentoNOFiscal(string linea)
        {
            // The closing text is printed as part of the same "810" command, so a caller with
            // nothing to add still passes a string, which may be empty.
            lcadena = "810" + linea;
            port_status = Mi_Enlace.SendCmd(lcadena);
            return this.port_status;
        }

        public override string UltimoZ()
        {
            string data;
            // Each read-back uploads status "S1" into "nombre.txt" in the working directory and
            // reads its first line by fixed offsets. A shorter line, or an empty file, throws.
            port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            // The file is read whether or not UploadReportCmd reported success, so after a failed
            // upload it may hold data from an earlier call, or be missing and make the reader
            // throw.
            System.IO.StreamReader file00 = new System.IO.StreamReader("nombre.txt");
            data = file00.ReadLine();
            file00.Close();
            // Returns the 8 characters starting at index 72, so the line must have at least 80
            // characters.
            return data.Substring(72, 8);
        }

        public override string UltimaFactura()
        {
            string data;
            // Same S1 read-back as UltimoZ. Every call makes a new upload, so reading several
            // values sends one S1 request for each value.
            port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            System.IO.StreamReader file00 = new System.IO.StreamReader("nombre.txt");
            data = file00.ReadLine();
            file00.Close();
            // Returns the 8 characters starting at index 20 of the same status line.
            return data.Substring(20, 8);
        }

       

        public override string SerialImpre()
        {
            string data;
            port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            System.IO.StreamReader file00 = new System.IO.StreamReader("nombre.txt");
            data = file00.ReadLine();
            file00.Close();
            // Returns the 10 characters starting at index 91, so the line needs at least 101
            // characters.
            return data.Substring(91, 10);
        }

        public override bool ProbarConexion()
        {
            // Reopens the port on PuertoImpresora before calling CheckFprinter, so a changed port
            // name is picked up here. Only ObjectDisposedException becomes false; other exceptions
            // from the link propagate.
            try
            {
                //Se cierra el puerto de la impreoera
                Mi_Enlace.CloseFpctrl();
                //Se abre el puerto de la impresora
                Mi_Enlace.OpenFpctrl(this.PuertoImpresora);
                return Mi_Enlace.CheckFprinter();
            }
            catch (ObjectDisposedException)
            {
                return false;
            }
        }

        public string FuncionLeft(string sCadena, int iLongitud)
        {
            string letra = string.Empty;
            int a;
            // Asking for more characters than sCadena holds returns an empty string, and so does
            // asking for zero.
            if (iLongitud > sCadena.Length)
            {
                return string.Empty;
            }
            else
            {
            for (a = 0; a < iLongitud; a++)
            {
                letra = sCadena[a].ToString();
            }

            return letra;
            }
        }

        public override bool AbrirGaveta()
        {
            return true;
        }


        //comentario de cliente personlizado
        public override bool RenglonesComentario(string linea)
        {
            // Sends the text with an "@" prefix and reports true even when the send fails,
            // although port_status still records the real result.
            this.port_status = Mi_Enlace.SendCmd("@" + linea);
            return true;
        }

        public override void imprimeComentarioFinal(string comentario, string vendedor, string turno, string num_fac, string caja, string sucursal, string supervisor, string items)
        {
            throw new NotImplementedException("imprimeComentarioFinal");
        }

        /// <summary>
        /// Applies the same net adjustment as CierreFacturaParcialInterno, "3" followed by "p+" or
        /// "p-" with the difference of the two percentages, but never sends a footer. If neither
        /// percentage is positive it sends nothing and returns the previous port_status.
        /// </summary>
        public override bool CierreDevolucionParcial(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo)
        {
            int recarg = 0;
            int recarg2 = 0;
            string descuent = string.Empty;

            if (descuento > 0 || recargo > 0)
            {
                this.lcadena = "3";
                this.port_status = Mi_Enlace.SendCmd(lcadena);

                // el descuento y el recargo se comparan para saber el signo del monto a mandar 
                //la impresora fiscal toma el mas positivo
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
                recarg = (int)decimal.Truncate(recargo);
                recarg2 = (int)decimal.Truncate((recargo - recarg) * 100);
                descuent = string.Format("{0:00}", recarg);
                descuent += string.Format("{0:00}", recarg2);
                string men = "0000";
                recargo = recargo * 100;
                men = recargo.ToString();
                men = "0000" + men;
                lcadena += descuent;
                port_status = Mi_Enlace.SendCmd(lcadena);
            }
            return port_status;
        }

        public override string[] MensajeError()
        {
            throw new NotImplementedException("MensajeError");
        }

        public override bool ErrorEstatus()
        {
            return true;
        }

        public override short TipoComentarioRenglon()
        {
            return 1;
        }

        public override string UltimaNC()
        {
            string data;
            port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            System.IO.StreamReader file00 = new System.IO.StreamReader("nombre.txt");
            data = file00.ReadLine();
            file00.Close();
            // Returns the 8 characters starting at index 46 of the same uploaded status line.
            return data.Substring(46, 8);
        }


        public override bool ReimprimirFactura(string sNumeroFiscal)
        {
            // sNumeroFiscal needs at least 8 characters, or Substring throws. The first character
            // is dropped and the next 7 are kept: "00001234" becomes "0001234", and the command
            // becomes "RF00012340001234", with the number sent twice.
            sNumeroFiscal = sNumeroFiscal.Substring(1, 7);
            lcadena = "RF" + sNumeroFiscal + sNumeroFiscal;
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }

        public override bool ReimprimirNotaDeCredito(string sNumeroFiscal)
        {
            // Same trimming and doubled number as ReimprimirFactura, with the "RC" prefix.
            sNumeroFiscal = sNumeroFiscal.Substring(1, 7);
            lcadena = "RC" + sNumeroFiscal + sNumeroFiscal;
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }

        /// <summary>
        /// From here on, the flag methods return fixed answers; none of them sends a command or
        /// reads the printer.
        /// </summary>
        public override bool ManejaComentario()
        {
            return true;
        }

        public override bool ManejaComentarioFinal()
        {
            return false;
        }

        public override bool PermiteRecargoGlobal()
        {
            return true;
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
            return false;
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

        /// <summary>
        /// 3 matches the three quantity decimals that the line-item methods encode: num_nivel in
        /// the sale and return lines, and the "000" format in DevuelveRenglon.
        /// </summary>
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
            return "";
        }
    }
}
