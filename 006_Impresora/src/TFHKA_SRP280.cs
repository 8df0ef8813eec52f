/*
 * Drives a fiscal printer through a single static Tfhka link and turns invoice, credit-note,
 * payment, non-fiscal and report calls into command strings sent with SendCmd. The header methods
 * close and reopen the serial port, and an invoice then takes item lines, a partial close for the
 * net global discount or surcharge, and a final close that sends the payments and "101". Amounts
 * become fixed-width, zero-padded digit fields whose widths and decimal counts depend on an
 * optional FLAG1 value from an auxiliary dictionary. Failures become messages built by
 * ObtenerError from the printer's status text, and the "last number" queries cut fixed positions
 * out of a report file the link writes to disk. The public fields lcadena and port_status are
 * overwritten by almost every call, so they only describe the latest command.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using System.Text;
using System.Windows.Forms;
using System.Threading;
using TFHKADIR;

namespace Impresora
{
    /// <summary>
    /// Implements the Impresora members for this printer model; the capability queries such as
    /// PermiteDescRenglon return constants and never ask the device.
    /// </summary>
    public class TFHKA_SRP280 : Impresora
    {
        /// <summary>
        /// Backing field for PuertoImpresora; it holds the port name passed to OpenFpctrl each time
        /// a header method or ProbarConexion reopens the link.
        /// </summary>
        private string puertoImpresora;
        

        /// <summary>
        /// Holds the last command string built by any method; each method overwrites it before
        /// sending.
        /// </summary>
        public string lcadena = "";
        public string lcadena2 = "";
        public string lcadena3 = "";
        /// <summary>
        /// Holds the result of the most recent SendCmd. Methods that send several commands keep
        /// only the last result unless they check it after each send.
        /// </summary>
        public bool port_status = false;
        
        /// <summary>
        /// Chains to the port constructor with "COM1" as the default port name.
        /// </summary>
        public TFHKA_SRP280 () :this("COM1")
        {

        }

        public TFHKA_SRP280(string puerto)
        {
            PuertoImpresora = puerto;
            // Mi_Enlace is static, so constructing any instance replaces the link used by every
            // instance. The link is only created here; it is opened later by OpenFpctrl in a
            // header method or in ProbarConexion.
            Mi_Enlace = new TFHKADIR.Tfhka(puerto);
        }

        /// <summary>
        /// Fixed at 40 characters per comment line for this model.
        /// </summary>
        public override short LargoComentReng
        {
            get { return 40; }
        }

        public string PuertoImpresora
        {
            get { return puertoImpresora; }
            set { puertoImpresora = value; }
        }
       

        public override string Modelo()
        {
            return "TFHKVENSRP280-SRP812-HKA80";
        }

        /// <summary>
        /// Shared by all instances; every command in the class goes through this one link.
        /// </summary>
        public static TFHKADIR.Tfhka Mi_Enlace;

        /// <summary>
        /// Returns true only when the last header line is accepted; otherwise it throws with the
        /// printer status text. Any exception inside the try block, including XML parsing errors,
        /// is replaced by that status message.
        /// </summary>
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit)
        {
            try
            {
                // Closing before opening lets the call work whether or not the port was already
                // open, so each invoice starts on a freshly opened connection.
                Mi_Enlace.CloseFpctrl();
                Mi_Enlace.OpenFpctrl(PuertoImpresora);
                AbrirGaveta();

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
                   // In the custom path direccion must be a well-formed XML document whose root
                   // element is custom. With another root, Element returns null and the
                   // NullReferenceException ends in the catch below.
                   XDocument root = XDocument.Parse(direccion);
                   int lineaNro = 1;
                   // The linea elements are taken from under I100, or from under I101 only when
                   // I100 yields none. With three linea elements the commands are i01, i02 and
                   // i03, each followed by the element text.
                   var items = root.Element("custom").Descendants("I100").Descendants("linea");
                   if (items.Count() == 0)
                   {
                       items = root.Element("custom").Descendants("I101").Descendants("linea");
                   }
                   foreach (var item in items)
                   {
                       // The "0#" format pads the counter to two digits, so 1 becomes "01" and 12
                       // stays "12".
                       lcadena = "i" + lineaNro.ToString("0#") + item.Value.ToString();
                       port_status = Mi_Enlace.SendCmd(lcadena);
                       lineaNro++;
                   }
               }

             }
            catch (Exception)
            {
                throw new Exception(ObtenerError());
            }

            // Only the result of the last SendCmd is checked here; earlier lines that were
            // rejected do not stop the method.
            if (!port_status)
            {
                throw new Exception(ObtenerError());
            }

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
         /// Sends "I0Z", then blocks the calling thread for 3 seconds before returning the link's
         /// result.
         /// </summary>
         public override bool ReporteZ()
         {
             try
             {
                    port_status = Mi_Enlace.SendCmd("I0Z");
                    Thread.Sleep(3000);
                    return port_status;
             }
             catch (Exception ex)
             {
                // The new exception keeps only the message text, not the type or stack trace of
                // the original.
                throw new Exception(ex.Message);
             }
         }

                 /// <summary>
                 /// Sends "I0X" and returns the result at once, without the delay that ReporteZ
                 /// adds.
                 /// </summary>
                 public override bool ReporteX()
         {
            port_status = Mi_Enlace.SendCmd("I0X");
            return port_status;
         }

        /// <summary>
        /// Builds one item command as rate prefix + price field + quantity field + 36-character
        /// description and sends it. A positive descuento then sends a separate "p-" command. The
        /// result of that last send is returned.
        /// </summary>
        public override bool RenglonesFactura(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, decimal montoDescuento, Dictionary<string, string> ComandoAux)
        {
            string cant_ten = "00000000";
            string mont_ten = "0000000000";

            decimal cant_auxi = 0;
            double monto_auxi = 0;

            string Desc = "0000";
            int centavos = 0;
            int entero = 0;

            string cantidad_aux = string.Empty, precio_aux = string.Empty;
            decimal aux_d;

            // Default number of price decimals; a FLAG1 entry in ComandoAux replaces it, and 3
            // also switches to the wider field layout below.
            int indicadorTasaIva = 2;
            int nearTo = 10;
           
            int miltipicadorExtra = 0;
            int multipicadorBase = 8;
            

            int indicadorTasaIvaPrecio = 2;
            int indicadorDecimales = 3;

            //bloque de codigo para valor por defecto campos
            long parte_entera;
            string cantidad_ten ="";
            string precio_ten = "";
            System.Text.StringBuilder cant_builder = new System.Text.StringBuilder("");
            System.Text.StringBuilder dec_builder = new System.Text.StringBuilder("");
            System.Text.StringBuilder totalcant_builder = new System.Text.StringBuilder("");

            // When ComandoAux has any entry, the tasa argument is ignored: the prefix comes from
            // the TASA key or stays a single space. A null ComandoAux throws before anything is
            // sent.
            if (ComandoAux.Count > 0)
            {
                lcadena = " ";
                if (ComandoAux.ContainsKey("TASA"))
                    lcadena = ComandoAux["TASA"].ToString();
                // FLAG1 must hold an integer string, or Convert.ToInt32 throws FormatException.
                if (ComandoAux.ContainsKey("FLAG1"))
                    indicadorTasaIva = Convert.ToInt32(ComandoAux["FLAG1"].ToString());
             }
            else
            {
                // tasa is trimmed and only the three exact values below are kept as the prefix;
                // any other value, including an empty one, becomes a single space. A null tasa
                // throws.
                switch (tasa.Trim())
                {
                    case "!":
                    case "\"":
                    case "#":                        
                        lcadena = tasa.Trim();
                        break;

                    default:
                        lcadena = " ";
                        break;
                }
            }
            // The quantity always carries 3 decimals. With FLAG1 = 3 the quantity field is 17
            // characters and the price field 16 with 2 decimals; otherwise they are 8 and 10
            // characters, and the price uses FLAG1 decimals.
            indicadorDecimales = 3;
            if(indicadorTasaIva == 3)
            {
                nearTo = 16;
                multipicadorBase = 17;
                indicadorTasaIvaPrecio = 2;
                precio_ten = "";
                cantidad_ten = "";
            }else
            {
                nearTo = 10;
                multipicadorBase = 8;
                indicadorTasaIvaPrecio = indicadorTasaIva;
                cantidad_ten = "";
                precio_ten = "";
            }
           
            // "1" followed by indicadorDecimales zeros, that is 1000 for three decimals.
            miltipicadorExtra = Int32.Parse("1" + "".PadRight(indicadorDecimales,'0'));
            parte_entera = Decimal.ToInt64(Decimal.Truncate(cantidad));
            // The fraction is truncated, not rounded. For cantidad 2.5 this gives parte_entera 2
            // and centavos 500; for 1.2345 it gives 1 and 234.
            centavos = Decimal.ToInt32(Decimal.Truncate((cantidad - parte_entera) * miltipicadorExtra));

            // The zero padding fills the field minus the integer digits and decimals. With width 8
            // and quantity 2.5, 8 - (1 + 3) = 4 zeros give "00002", and the decimals then make
            // "00002500". If the integer part has more digits than fit, the count goes negative
            // and PadLeft throws ArgumentOutOfRangeException.
            cant_builder.Append("".PadLeft((multipicadorBase) - (Convert.ToString(parte_entera).Trim().Length + indicadorDecimales), '0'));
            cant_builder.Append(Convert.ToString(parte_entera).Trim());

            
                      

            // Zero decimals become "000"; otherwise they are left-padded, so centavos 5 (from
            // .005) becomes "005".
            if (centavos == 0)
            {
                totalcant_builder.Append("".PadRight(indicadorDecimales, '0'));
            }
            else
            {
                totalcant_builder.Append("".PadLeft(indicadorDecimales - Convert.ToString(centavos).Trim().Length, '0'));
                totalcant_builder.Append(Convert.ToString(centavos).Trim());
            }

            dec_builder.Append(totalcant_builder);
           
            cantidad_ten = cantidad_ten + cant_builder.ToString() + dec_builder.ToString();

            // The builders are emptied so that the price field below is built from scratch with
            // the same three builders.
            cant_builder.Length = 0;
            cant_builder.Capacity = 0;
            dec_builder.Length = 0;
            dec_builder.Capacity = 0;
            totalcant_builder.Length = 0;
            totalcant_builder.Capacity = 0;
     
            // "1" followed by the price decimal count; with the default 2 this is 100.
            miltipicadorExtra = Int32.Parse("1" + "".PadRight(indicadorTasaIvaPrecio, '0'));
            parte_entera = Decimal.ToInt64(Decimal.Truncate(precio));
            centavos = Decimal.ToInt32(Decimal.Truncate((precio - parte_entera) * miltipicadorExtra));

            // For precio 15.75 with the default layout, 10 - (2 + 2) = 6 zeros precede "15", and
            // "75" follows, giving "0000001575".
            cant_builder.Append("".PadLeft((nearTo) - (Convert.ToString(parte_entera).Trim().Length + indicadorTasaIvaPrecio), '0'));
            cant_builder.Append(Convert.ToString(parte_entera).Trim());


            // With zero price decimals the field holds only the padded integer digits and has no
            // fractional part.
            if (indicadorTasaIvaPrecio == 0)
            {
                totalcant_builder.Append("");
            }
            else
            {
                if (centavos == 0)
                {
                    totalcant_builder.Append("".PadRight(indicadorTasaIvaPrecio, '0'));
                }
                else
                {
                    totalcant_builder.Append("".PadLeft(indicadorTasaIvaPrecio - Convert.ToString(centavos).Trim().Length, '0'));
                    totalcant_builder.Append(Convert.ToString(centavos).Trim());
                }
            }

            dec_builder.Append(totalcant_builder);
            precio_ten = precio_ten +cant_builder.ToString() + dec_builder.ToString();


            aux_d = cantidad * 1000;
            cant_ten = cant_ten + aux_d.ToString();
            mont_ten = mont_ten + cant_auxi.ToString();

            // Padding to 37 and then cutting to 36 always leaves exactly 36 characters, truncating
            // longer descriptions.
            descripcion = descripcion.Trim().PadRight(37, ' ');
            // With default settings, a space prefix, quantity 2.5 and price 15.75, the command is
            // " 0000001575" + "00002500" + the 36-character description, 55 characters in all.
            lcadena = lcadena + precio_ten + cantidad_ten + (descripcion.Length > 36 ? descripcion.Substring(0, 36) : descripcion);

            port_status = Mi_Enlace.SendCmd(lcadena);


            // The discount goes out as "p-" followed by two integer digits and two truncated
            // fraction digits, so 10.5 sends "p-1050". From 100 upward the integer part takes
            // three digits, so 100 sends "p-10000".
            if (descuento > 0)
            {
                entero = Decimal.ToInt32(Decimal.Truncate(descuento));
                centavos = Decimal.ToInt32(Decimal.Truncate((descuento - entero) * 100));
                cantidad_ten = string.Format("{0:00}", entero);
                cantidad_ten += string.Format("{0:00}", centavos);
                descuento *= 100;
                Desc = descuento.ToString();
                Desc = "0000" + Desc;
                lcadena = "p-";


                lcadena = lcadena + cantidad_ten;
                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            return port_status;

        }

        /// <summary>
        /// Passes an empty footer, so the DECRETO3085 lines are never printed through this entry
        /// point.
        /// </summary>
        public override bool CierreFacturaParcial3085(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
        }

        /// <summary>
        /// Same as CierreFacturaParcial3085: it delegates with an empty footer message.
        /// </summary>
        public override bool CierreFacturaParcial(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
        }

        /// <summary>
        /// When either amount is positive, sends "3" and then one net adjustment. A surcharge
        /// larger than the discount sends "p+" with the difference; otherwise "p-" is sent with
        /// discount minus surcharge. For descuento 5 and recargo 2 this gives "p-0300"; equal
        /// nonzero values give "p-0000".
        /// </summary>
        public override bool CierreFacturaParcialInterno(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo, string MensajeFooter)
        {
            int entero = 0;
            int centavos = 0;
            string cantidad_ten = string.Empty;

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
                    recargo = (descuento - recargo);
                }
                // The fraction is truncated to two digits, so a net 3.456 is sent as "0345".
                entero = Decimal.ToInt32(Decimal.Truncate(recargo));
                centavos = Decimal.ToInt32(Decimal.Truncate((recargo - entero) * 100));
                cantidad_ten = string.Format("{0:00}", entero);
                cantidad_ten += string.Format("{0:00}", centavos);

                string Desc = "0000";
                recargo *= 100;
                Desc = recargo.ToString();
                Desc = "0000" + Desc;

                lcadena = lcadena + cantidad_ten;
                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            // The comparison is exact and case-sensitive. A null MensajeFooter throws here.
            if (MensajeFooter.Equals("DECRETO3085"))
            {
                lcadena = "i00SE APLICARA REBAJA DEL I.V.A.";
                port_status = Mi_Enlace.SendCmd(lcadena);
                lcadena = "i01SEGUN DECRETO 3.085/G.0.41.239";
                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            // "w" is always sent, even when no adjustment or footer went out, and its result is
            // not stored. The return value is therefore the last adjustment or footer result; if
            // none was sent, it is whatever an earlier call left in port_status.
            lcadena = "w";
            Mi_Enlace.SendCmd(lcadena);

            return port_status;

        }

        /// <summary>
        /// Converts each decimal amount to a string with the current culture. CierreFacturaFinalS
        /// parses it back with Decimal.Parse, which uses the same culture, then sends the payments
        /// and the closing command.
        /// </summary>
        public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno, 
            string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<String, Decimal> formPago)
        {
            Dictionary<string, string> formPago2 = new Dictionary<string, string>();
            foreach (KeyValuePair<string, Decimal> rec_formPago in formPago)
            {
                formPago2.Add(rec_formPago.Key, rec_formPago.Value.ToString());
            }
            return CierreFacturaFinalS(tipo, telef, direc, vendedor, turno, num_fac, caja, sucursal, cajero, totalItems, vuelto, totalPag, formPago2);
        }

        /// <summary>
        /// Sends one payment command for each of the codes 02, 05 and 09, in that order. It then
        /// sends "101", and it returns 1 when the printer accepts them all; otherwise it throws.
        /// </summary>
        private int CierreFacturaFinalS(int tipo, string telef, string direc, string vendedor, string turno, 
            string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<String, String> formPago)
        {
            string cant_ten = string.Empty;
            //bloque de codigo para valor por defecto campos
            int indicadorTasaIva = 2;
            // Holds 10 to the power of the decimal count, the factor used to turn the fraction of
            // each payment into digits.
            int nearTo2 = 1;
            int nearTo = 12;
            int centavos = 0;

            int indicadorDecimales = 2;
            long parte_entera;
            string Modo_pago = "01";
            string decimales_pagos = "";
            System.Text.StringBuilder cant_builder = new System.Text.StringBuilder("");
            System.Text.StringBuilder dec_builder = new System.Text.StringBuilder("");
            System.Text.StringBuilder totalcant_builder = new System.Text.StringBuilder("");
            System.Text.StringBuilder pago_builder = new System.Text.StringBuilder("");
            if (formPago != null)
            {

                if (formPago.ContainsKey("FLAG1"))
                    indicadorTasaIva = Convert.ToInt32(formPago["FLAG1"].ToString());
                // With FLAG1 = 3 each payment field is 17 characters with 2 decimals; otherwise it
                // is 12 characters with FLAG1 decimals, which is 2 by default.
                if (indicadorTasaIva == 3)
                {
                    nearTo = 17;
                    indicadorDecimales = 2;
                    decimales_pagos = "";
                }else
                {
                    nearTo = 12;
                    indicadorDecimales = indicadorTasaIva;
                    decimales_pagos = "";
                }
                nearTo2 = Int32.Parse("1" + "".PadRight(indicadorDecimales, '0'));
                // Only the keys "02", "05" and "09" are looked up; any other payment keys in
                // formPago are never sent.
                for (int i = 0; i < 3; i++)
                {
                    switch (i)
                    {
                        case 0:
                            Modo_pago = "02";
                            break;
                        case 1:
                            Modo_pago = "05";
                            break;
                        case 2:
                            Modo_pago = "09";
                            break;
                    }
                    // Absent keys, null values and amounts that are zero or negative are skipped.
                    // A value that is not a number throws FormatException from Decimal.Parse.
                    if((formPago.ContainsKey(Modo_pago))&&(formPago[Modo_pago]!=null))
                        if (Decimal.Parse(formPago[Modo_pago]) > 0)
                        {
                            // For "02" with "120.5" and the default layout, parte_entera is 120
                            // and centavos 50. Twelve minus (3 + 2) gives 7 zeros, so the command
                            // is "2" + "02" + "000000012050".
                            parte_entera = Decimal.ToInt64(Decimal.Truncate(Decimal.Parse(formPago[Modo_pago])));
                            centavos = Decimal.ToInt32(Decimal.Truncate((Decimal.Parse(formPago[Modo_pago]) - parte_entera) * nearTo2));

                            cant_builder.Append("".PadLeft((nearTo) - (Convert.ToString(parte_entera).Trim().Length + indicadorDecimales), '0'));
                            cant_builder.Append(Convert.ToString(parte_entera).Trim());

                            // With zero decimals nothing reaches totalcant_builder, so the field
                            // ends up holding only the padded integer digits.
                            if (indicadorDecimales == 0)
                            {
                                dec_builder.Append("");
                            }
                            else
                            {
                                if (centavos == 0)
                                {
                                    totalcant_builder.Append("".PadRight(indicadorDecimales, '0'));
                                }
                                else
                                {
                                    totalcant_builder.Append("".PadLeft(indicadorDecimales - Convert.ToString(centavos).Trim().Length, '0'));
                                    totalcant_builder.Append(Convert.ToString(centavos).Trim());
                                }
                            }

                            dec_builder.Append(totalcant_builder);
                            pago_builder.Append(decimales_pagos).Append(cant_builder).Append(dec_builder);
                            port_status = Mi_Enlace.SendCmd("2" + Modo_pago + pago_builder.ToString());
                            // The first rejected payment throws, so the later codes and the
                            // closing "101" are not sent.
                            if (!port_status)
                                throw new Exception(ObtenerError());
                        }
                     // Emptied after every code, whether or not it was sent, so an amount never
                     // carries over into the next payment.
                     cant_builder.Length = 0;
                     cant_builder.Capacity = 0;
                     dec_builder.Length = 0;
                     dec_builder.Capacity = 0;
                     totalcant_builder.Length = 0;
                     totalcant_builder.Capacity = 0;
                     pago_builder.Length = 0;
                     pago_builder.Capacity = 0;
                }
            }
            // Sent even when formPago is null or every amount was skipped.
            port_status = Mi_Enlace.SendCmd("101");
            if (!port_status)
                throw new Exception(ObtenerError());
            return 1;
        }

        /// <summary>
        /// Closes a credit note with "3" followed by "101", and returns true when the printer
        /// accepts "101"; otherwise it throws.
        /// </summary>
        public override bool CierreDevolucion(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto)
        {
            lcadena = "3";
            port_status = Mi_Enlace.SendCmd(lcadena);

            lcadena = "101"; 
            port_status = Mi_Enlace.SendCmd(lcadena);
            if (!port_status)
                throw new Exception(ObtenerError());
       
            return true;
        }

        /// <summary>
        /// Ignores its argument and always returns an empty string.
        /// </summary>
        public string quita(String cadena)
        {
            return string.Empty;
        }

        /// <summary>
        /// Sends a fixed command string and returns the link's result as text, "True" or "False".
        /// </summary>
        public override string Modelo2()
        {
            lcadena = "201000000003000";
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status.ToString();
        }

        /// <summary>
        /// Prints the credit-note header. Customer names longer than 30 characters continue on line
        /// i01, which moves the later numbered lines down by one. Addresses longer than 34
        /// characters have their remainder printed on the next numbered line, which moves the
        /// later numbered lines down by one.
        /// </summary>
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol)
        {
            // Unlike EncabezadoFactura there is no try block here, so port and XML errors reach
            // the caller unchanged, and no status check throws on a rejected line.
            Mi_Enlace.CloseFpctrl();
            Mi_Enlace.OpenFpctrl(PuertoImpresora);

                if (!direccion.ToLower().Contains("<custom>"))
                {
                    // The tags iS*, iR*, iI*, iF* and iD* carry no line number and are sent
                    // between the numbered lines, which keep counting up with no gaps.
                    if (cliente.Length > 30)
                    {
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
                            // The address line above carries the whole address, and this line adds
                            // again every character from index 34 on.
                            lcadena = "i03" + direccion.Substring(34, direccion.Length - 34);
                            port_status = Mi_Enlace.SendCmd(lcadena);
                            lcadena = "i04Tlf: " + telefono;
                            port_status = Mi_Enlace.SendCmd(lcadena);
                            lcadena = "iI*" + serial.Trim();
                            port_status = Mi_Enlace.SendCmd(lcadena);
                            lcadena = "iF*" + Nfact_profit.Trim();
                            port_status = Mi_Enlace.SendCmd(lcadena);
                            lcadena = "i05Dev: " + Ndevol.Trim();
                            port_status = Mi_Enlace.SendCmd(lcadena);
                            // fechafact must have at least 10 characters, or Substring throws. A
                            // 15-character value is sent as its first 10 characters, a space and
                            // its last 5.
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
                    // In the custom path the first linea goes to iS* and the third to iR*; the
                    // rest are numbered from 01. Five lines give iS*, i01, iR*, i02 and i03.
                    XDocument root = XDocument.Parse(direccion);
                    int lineaNro = 1;
                    int lineaSinTitulo = 1;
                    var items = root.Element("custom").Descendants("I100").Descendants("linea");
                    if (items.Count() == 0)
                    {
                        items = root.Element("custom").Descendants("I101").Descendants("linea");
                    }
                    foreach (var item in items)
                    {
                        if (lineaNro == 1)
                            lcadena = "iS*" + item.Value.ToString();
                        else if (lineaNro == 3)
                            lcadena = "iR*" + item.Value.ToString();
                        else                        
                        {
                            lcadena = "i" + lineaSinTitulo.ToString("0#") + item.Value.ToString();
                            lineaSinTitulo++;
                        }

                        port_status = Mi_Enlace.SendCmd(lcadena);
                        lineaNro++;
                    }
                }
            // Returns the last command's result without throwing, even when it is false.
            return port_status;
        }

        /// <summary>
        /// This overload sends nothing and always reports success.
        /// </summary>
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol, string tipo, string ncf, string ncf_afec, string exonerado, string Nfac_afec)
        {
            return true;
        }

        /// <summary>
        /// Uses the same price and quantity layout as RenglonesFactura, but the rate prefix is one
        /// of "d0" to "d3". That prefix comes from ComandoAux when it has entries, from a numeric
        /// rate when tasa parses, or from tasa itself when it is exactly d1, d2 or d3.
        /// </summary>
        public override bool RenglonesDevolucion(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, Dictionary<String, String> ComandoAux)
        {
            string cant_ten = "00000000";
            string mont_ten = "0000000000";

            decimal cant_auxi = 0;
            double monto_auxi = 0;

            string Desc = "0000";
            int centavos = 0;
            int entero = 0;

            string cantidad_aux = string.Empty, precio_aux = string.Empty;
            decimal aux_d;

            int indicadorTasaIva = 2;
            int nearTo = 10;

            int miltipicadorExtra;
            int multipicadorBase = 8;

            int indicadorTasaIvaPrecio;
            int indicadorDecimales;

            //bloque de codigo para valor por defecto campos
            decimal bandera;
            long parte_entera;

            string precio_ten = "";
            string cantidad_ten = "";
            System.Text.StringBuilder dec_builder = new System.Text.StringBuilder("");
            System.Text.StringBuilder cant_builder = new System.Text.StringBuilder("");
            System.Text.StringBuilder totalcant_builder = new System.Text.StringBuilder("");

            if (ComandoAux.Count > 0)
            {
                lcadena = "d0";
                if (ComandoAux.ContainsKey("TASA"))
                    lcadena = ComandoAux["TASA"].ToString();

                if (ComandoAux.ContainsKey("FLAG1"))
                    indicadorTasaIva = Convert.ToInt32(ComandoAux["FLAG1"].ToString());
            }else  if (Decimal.TryParse(tasa, out bandera) == true)
            {
                // Rates 12 and 16 both map to "d1", 8 to "d2" and 22 to "d3"; any other number
                // falls back to "d0". Parsing uses the current culture.
                if (bandera == 12 || bandera == 16)
                    lcadena = "d1";
                else if (bandera == 8)
                    lcadena = "d2";
                else if (bandera == 22)
                    lcadena = "d3";
                else
                    lcadena = "d0";
            }
            else
            {                
                switch (tasa.Trim())
                {
                    case "d1":
                    case "d2":
                    case "d3":
                        lcadena = tasa.Trim();
                        break;
                    default:
                        lcadena = "d0";
                        break;
                }
            }

            // From here the field building matches RenglonesFactura step for step. Quantity 2.5
            // and price 15.75 with prefix "d1" produce "d10000001575" + "00002500" + the
            // description.
            indicadorDecimales = 3;

            if (indicadorTasaIva == 3)
            {
                nearTo = 16;
                multipicadorBase = 17;
                indicadorTasaIvaPrecio = 2;
                precio_ten = "";
                cantidad_ten = "";
            }else
            {
                nearTo = 10;
                multipicadorBase = 8;
                indicadorTasaIvaPrecio = indicadorTasaIva;
                cantidad_ten = "";
                precio_ten = "";
            }

            miltipicadorExtra = Int32.Parse("1" + "".PadRight(indicadorDecimales, '0'));
            parte_entera = Decimal.ToInt64(Decimal.Truncate(cantidad));
            centavos = Decimal.ToInt32(Decimal.Truncate((cantidad - parte_entera) * miltipicadorExtra));

            cant_builder.Append("".PadLeft((multipicadorBase) - (Convert.ToString(parte_entera).Trim().Length + indicadorDecimales), '0'));
            cant_builder.Append(Convert.ToString(parte_entera).Trim());


            if (centavos == 0)
            {
                totalcant_builder.Append("".PadRight(indicadorDecimales, '0'));
            }
            else
            {
                totalcant_builder.Append("".PadLeft(indicadorDecimales - Convert.ToString(centavos).Trim().Length, '0'));
                totalcant_builder.Append(Convert.ToString(centavos).Trim());
            }

            dec_builder.Append(totalcant_builder);

            cantidad_ten = cantidad_ten + cant_builder.ToString() + dec_builder.ToString();

            cant_builder.Length = 0;
            cant_builder.Capacity = 0;
            dec_builder.Length = 0;
            dec_builder.Capacity = 0;
            totalcant_builder.Length = 0;
            totalcant_builder.Capacity = 0;

            miltipicadorExtra = Int32.Parse("1" + "".PadRight(indicadorTasaIvaPrecio, '0'));
            parte_entera = Decimal.ToInt64(Decimal.Truncate(precio));
            centavos = Decimal.ToInt32(Decimal.Truncate((precio - parte_entera) * miltipicadorExtra));

            cant_builder.Append("".PadLeft((nearTo) - (Convert.ToString(parte_entera).Trim().Length + indicadorTasaIvaPrecio), '0'));
            cant_builder.Append(Convert.ToString(parte_entera).Trim());


            if (indicadorTasaIvaPrecio == 0)
            {
                totalcant_builder.Append("");
            }
            else
            {
                if (centavos == 0)
                {
                    totalcant_builder.Append("".PadRight(indicadorTasaIvaPrecio, '0'));
                }
                else
                {
                    totalcant_builder.Append("".PadLeft(indicadorTasaIvaPrecio - Convert.ToString(centavos).Trim().Length, '0'));
                    totalcant_builder.Append(Convert.ToString(centavos).Trim());
                }
            }

            dec_builder.Append(totalcant_builder);

            precio_ten = precio_ten + cant_builder.ToString() + dec_builder.ToString();

            aux_d = cantidad * 1000;
            cant_ten = cant_ten + aux_d.ToString();
            mont_ten = mont_ten + cant_auxi.ToString();
            descripcion = descripcion.Trim().PadRight(37, ' ');
            lcadena = lcadena + precio_ten + cantidad_ten + (descripcion.Length > 36 ? descripcion.Substring(0, 36) : descripcion);
            port_status = Mi_Enlace.SendCmd(lcadena);

            // Sends the same "p-" discount command as RenglonesFactura, after the item line.
            if (descuento > 0)
            {
                entero = Decimal.ToInt32(Decimal.Truncate(descuento));
                centavos = Decimal.ToInt32(Decimal.Truncate((descuento - entero) * 100));
                cantidad_ten = string.Format("{0:00}", entero);
                cantidad_ten += string.Format("{0:00}", centavos);
                descuento *= 100;
                Desc = descuento.ToString();
                Desc = "0000" + Desc;
                lcadena = "p-";


                lcadena = lcadena + cantidad_ten;
                port_status = Mi_Enlace.SendCmd(lcadena);
            }


            return port_status;

        }

        /// <summary>
        /// Uses fixed widths that ignore FLAG1: 8 integer and 2 decimal digits for the price, then
        /// 5 integer and 3 decimal digits for the quantity. A negative quantity is made positive
        /// first, so -2.5 at 15.75 gives "0000001575" + "00002500".
        /// </summary>
        public override bool DevuelveRenglon(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento)
        {
            string cant_ten = "00000000";
            string mont_ten = "0000000000";

            decimal cant_auxi = 0;
            double monto_auxi = 0;

            string Desc = "0000";
            int centavos = 0;
            int entero = 0;

            string cantidad_aux = string.Empty, precio_aux = string.Empty;

            lcadena = "";
            // A tasa that is not a number throws FormatException; a null tasa converts to 0 and
            // takes the last branch.
            decimal i_tasa = Convert.ToDecimal(tasa);
            if (i_tasa == 12 || i_tasa == 16)
                lcadena = "" + char.ConvertFromUtf32(161);
            else if (i_tasa == 8)
                lcadena = "" + char.ConvertFromUtf32(162);
            else if (i_tasa == 22)
                lcadena = "" + char.ConvertFromUtf32(163);
            else
                lcadena = lcadena + '\xA0';

            // Only the quantity's sign is flipped; the price is used as given.
            if (cantidad < 0)
                cantidad *= -1;

            entero = Decimal.ToInt32(Decimal.Truncate(cantidad));
            centavos = Decimal.ToInt32(Decimal.Truncate((cantidad - entero) * 1000));
            cantidad_aux = string.Format("{0:00000}", entero);
            cantidad_aux += string.Format("{0:000}", centavos);


            entero = Decimal.ToInt32(Decimal.Truncate(precio));
            centavos = Decimal.ToInt32(Decimal.Truncate((precio - entero) * 100));
            precio_aux = string.Format("{0:00000000}", entero);
            precio_aux += string.Format("{0:00}", centavos);

            decimal aux_d;
            aux_d = cantidad * 1000;
            cant_ten = cant_ten + aux_d.ToString();
            mont_ten = mont_ten + cant_auxi.ToString();

            descripcion = descripcion.Trim().PadRight(37, ' ');
            lcadena = lcadena + precio_aux + cantidad_aux + (descripcion.Length > 36 ? descripcion.Substring(0, 36) : descripcion);

            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }

        /// <summary>
        /// Sends "e" and returns the link's result.
        /// </summary>
        public override bool LimpiaBuffer()
        {
            lcadena = "e";
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }

        /// <summary>
        /// Sends "7" and returns the link's result; nothing is reset locally.
        /// </summary>
        public override bool AnularFactura()
        {
            lcadena = "7";
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }



        /// <summary>
        /// Capability answers are constants and do not depend on the device state.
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
        /// The open and each body line both use prefix "800"; only CierreDocumentoNOFiscal uses
        /// "810". The open sends a fixed title line.
        /// </summary>
        public override bool AbreDocumentoNOFiscal()
        {
            lcadena = "800" + "Documento No Fiscal";
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }

        public override bool RenglonDocumentoNOFiscal(String linea)
        {
            lcadena = "800" + linea;
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }

        public override bool CierreDocumentoNOFiscal(String linea)
        {
            lcadena = "810" + linea;
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }

        /// <summary>
        /// Asks the link to write the "S1" report to nombre.txt in the working directory, replacing
        /// it on each call. Every "S" is removed from the first line before the 4 characters at
        /// index 76 are taken; a shorter line makes Substring throw.
        /// </summary>
        public override string UltimoZ()
        {
            port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            if (!port_status)
                throw new Exception(ObtenerError());
            using (StreamReader lector = new StreamReader("nombre.txt"))
            {
                string s1 = null;
                s1 = lector.ReadLine().Replace("S", "");//'aqui obtiene la cadena del archivo
                return s1.Substring(76, 4);
            }
        }

        /// <summary>
        /// Reads the same report as UltimoZ and returns the 8 characters at index 20, counted after
        /// every "S" is removed.
        /// </summary>
        public override string UltimaFactura()
        {
            port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            if (!port_status)
                throw new Exception(ObtenerError());
            using (StreamReader lector = new StreamReader("nombre.txt"))
            {
                string s1 = null;
                s1 = lector.ReadLine().Replace("S", "");//'aqui obtiene la cadena del archivo
                return s1.Substring(20, 8);
            }
        }

        /// <summary>
        /// Unlike the other readers, this cuts 8 characters at index 46 of the unmodified line and
        /// only then removes "S" from that slice, so the result can be shorter than 8.
        /// </summary>
        public override string UltimaNC()
        {
            port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            if (!port_status)
                throw new Exception(ObtenerError());
            using (StreamReader lector = new StreamReader("nombre.txt"))
            {
                string s1 = null;
                s1 = lector.ReadLine();//'aqui obtiene la cadena del archivo
                string a1 = (s1.Substring(46, 8)).Replace("S", "");

                return a1;
            }
        }
        /// <summary>
        /// Returns the 10 characters at index 91 of the first report line, counted after every "S"
        /// is removed.
        /// </summary>
        public override string SerialImpre()
        {
            port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            if (!port_status)
                throw new Exception(ObtenerError());

            using (StreamReader lector = new StreamReader("nombre.txt"))
            {
                string s1 = null;
                s1 = lector.ReadLine().Replace("S", "");//'aqui obtiene la cadena del archivo
                return s1.Substring(91, 10);
            }
        }

        /// <summary>
        /// Only ArgumentNullException and ObjectDisposedException are turned into false; any other
        /// exception from reopening the port reaches the caller.
        /// </summary>
        public override bool ProbarConexion()
        {
            try
            {
                Mi_Enlace.CloseFpctrl();
                Mi_Enlace.OpenFpctrl(PuertoImpresora);
                return Mi_Enlace.CheckFprinter();
            }
            catch (System.ArgumentNullException)
            {
                return false;
            }
            catch (ObjectDisposedException)
            {
                return false;
            }
        }

        /// <summary>
        /// Returns the first iLongitud characters, so ("ABCDE", 3) gives "ABC". A length beyond the
        /// string returns an empty string rather than the whole string, and zero or a negative
        /// length also gives "". A null string throws.
        /// </summary>
        public string FuncionLeft(string sCadena, int iLongitud)
        {
            string sCadRetorno = string.Empty;
            if (iLongitud > sCadena.Length)
            {
                return string.Empty;
            }
            for (int i = 0; i < iLongitud; i++)
            {
                sCadRetorno += sCadena[i].ToString();
            }
            return sCadRetorno;
        }

        public override bool PermiteRecargoGlobal()
        {
            return true;
        }

        /// <summary>
        /// Sends no command and always returns true; EncabezadoFactura calls it after reopening the
        /// port.
        /// </summary>
        public override bool AbrirGaveta()
        {
            return true;
        }

        /// <summary>
        /// Prefixes the text with "@", which is the style TipoComentarioRenglon reports. It stores
        /// the send result in port_status but always returns true.
        /// </summary>
        public override bool RenglonesComentario(String linea)
        {
            port_status = Mi_Enlace.SendCmd("@" + linea);
            return true;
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

        public override void imprimeComentarioFinal(string comentario, string vendedor, string turno, string num_fac, string caja, string sucursal, string supervisor, string items)
        {
            throw new NotImplementedException();
        }


        /// <summary>
        /// Sends the same net "3" plus "p+"/"p-" adjustment as CierreFacturaParcialInterno, but
        /// with no footer and no "w". With no positive amount nothing is sent, and the previous
        /// port_status is returned.
        /// </summary>
        public override bool CierreDevolucionParcial(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo)
        {
            int entero = 0;
            int centavos = 0;
            string cantidad_ten = string.Empty;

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
                    recargo = (descuento - recargo);
                }
                entero = Decimal.ToInt32(Decimal.Truncate(recargo));
                centavos = Decimal.ToInt32(Decimal.Truncate((recargo - entero) * 100));
                cantidad_ten = string.Format("{0:00}", entero);
                cantidad_ten += string.Format("{0:00}", centavos);

                string Desc = "0000";
                recargo *= 100;
                Desc = recargo.ToString();
                Desc = "0000" + Desc;

                lcadena = lcadena + cantidad_ten;
                port_status = Mi_Enlace.SendCmd(lcadena);

            }

            return port_status;
        }

        /// <summary>
        /// Reads the status and splits the trimmed Status_Error text into a two-character state
        /// code and an error code taken from the next five characters and trimmed. Both codes are
        /// looked up in the tables below. If the trimmed text is shorter than 7 characters,
        /// Substring throws.
        /// </summary>
        private string ObtenerError()
        {
            Dictionary<string, string> EstatusFiscal = new Dictionary<string, string>() {
                { "00","Status Desconocido"},
                { "01","En Modo Prueba y en Espera"},
                { "02","En Modo Prueba y Emisión de Documentos Fiscales"},
                { "03","En Modo Prueba y Emisión de Documentos No Fiscales"},
                { "04","En Modo Fiscal y en Espera"},
                { "05","En Modo Fiscal y Emisión de Documentos Fiscales"},
                { "06","En Modo Fiscal y Emisión de Documentos No Fiscales"},
                { "07","En Modo Fiscal y Cercana Carga Completa De La Memoria Fiscal Y en Espera"},
                { "08","En Modo Fiscal y Cercana Carga Completa De La Memoria Fiscal Y en Emisión de Documentos Fiscales"},
                { "09","En Modo Fiscal y Cercana Carga Completa De La Memoria Fiscal Y en Emisión de Documentos No Fiscales"},
                { "10","En Modo Fiscal y Carga Completa De La Memoria Fiscal Y en Espera"},
                { "11","En Modo Fiscal y Carga Completa De La Memoria Fiscal Y en Emisión de Documentos Fiscales"},
                { "12","En Modo Fiscal y Carga Completa De La Memoria Fiscal Y en Emisión de Documentos No Fiscales"}};

            // Keys are compared with the trimmed code, so "80" and "100" match only as written
            // here. An unknown code leaves the description null, which adds nothing to the
            // message.
            Dictionary<string, string> EstatusErrorFiscal = new Dictionary<string, string>() {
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
                { "153", "Error en la Apertura del Archivo" }};

            Mi_Enlace.ReadFpStatus();
            string strError = Mi_Enlace.Status_Error.Trim();

            string sCodigoEstatusFiscal = strError.Substring(0, 2);
            string sCodigoError = strError.Substring(2, 5).Trim();
            string descripcionEstado = string.Empty;
            EstatusFiscal.TryGetValue(sCodigoEstatusFiscal, out descripcionEstado);

            string descripcionError = string.Empty;
            EstatusErrorFiscal.TryGetValue(sCodigoError, out descripcionError);

            // A state "04" and error "80" give "Estado: 04.  En Modo Fiscal y en Espera.  Error:
            // 80.   Comando Invalido / Valor Invalido".
            return "Estado: " + sCodigoEstatusFiscal + ".  " + descripcionEstado + ".  Error: " + sCodigoError + ".   " + descripcionError;
        }

        public override bool ErrorEstatus()
        {

            // Unlike the table in ObtenerError this one has no "00" entry, so a zero error code
            // never throws.
            Dictionary<string, string> EstatusErrorFiscal = new Dictionary<string, string>() {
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
                { "153", "Error en la Apertura del Archivo" }};

            Mi_Enlace.ReadFpStatus();

            // Takes the third piece of the status text split on single spaces; repeated spaces
            // produce empty pieces and shift this position. If the piece matches a key,
            // ErrorStatusException carries its description; fewer than three pieces throw
            // IndexOutOfRangeException.
            if (EstatusErrorFiscal.Keys.Count(clave => clave == Mi_Enlace.Status_Error.Split(new char[] { ' ' })[2]) > 0)
                throw new ErrorStatusException(EstatusErrorFiscal[Mi_Enlace.Status_Error.Split(new char[] { ' ' })[2]]);

            return true;
        }

        public override short TipoComentarioRenglon()
        {
            return 1; //'Con simbolo @
        }

        /// <summary>
        /// Drops the first character and keeps the next seven, then sends them twice after "RF".
        /// "00001234" becomes "RF00012340001234". The number needs at least 8 characters, or
        /// Substring throws.
        /// </summary>
        public override bool ReimprimirFactura(string sNumeroFiscal)
        {
            sNumeroFiscal = sNumeroFiscal.Substring(1, 7);
            lcadena = "RF" + sNumeroFiscal + sNumeroFiscal;
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }

        /// <summary>
        /// Builds the same seven-character number as ReimprimirFactura, sent twice after "RC".
        /// </summary>
        public override bool ReimprimirNotaDeCredito(string sNumeroFiscal)
        {
            sNumeroFiscal = sNumeroFiscal.Substring(1, 7);
            lcadena = "RC" + sNumeroFiscal + sNumeroFiscal;
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }

        /// <summary>
        /// Constant answers that report reprint support without asking the printer.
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

        /// <summary>
        /// Matches the three quantity decimals that the item-line methods always write.
        /// </summary>
        public override int DecimalesCantidad()
        {
            return 3;
        }

        /// <summary>
        /// Returns an empty string without querying the printer.
        /// </summary>
        public override string TotalFactEnCurso()
        {
                return "";
        }
 

    }
}
