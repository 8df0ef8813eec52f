using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading;
using System.Xml.Linq;
using System.IO;

namespace Impresora
{
    /// <summary>
    /// Mi_Enlace is static, so every instance shares one printer link, and the most recently
    /// constructed instance decides which port that link was created for.
    /// </summary>
    public class TFHKADascom230 : Impresora
    {
        #region Inicializacion

        public static TFHKADIR.Tfhka Mi_Enlace;
        private string puertoImpresora;   //para guardar el puerto dado inicialmente

        public string lcadena;
        public bool port_status;

        /// <summary>
        /// Defaults to COM1 both for the stored port name and for the link.
        /// </summary>
        public TFHKADascom230()
        {
            PuertoImpresora = "COM1";
            Mi_Enlace = new TFHKADIR.Tfhka("COM1");
        }

        /// <summary>
        /// Keeps the port name so later calls can reopen the link on the same port through
        /// OpenFpctrl.
        /// </summary>
        public TFHKADascom230(string Puerto)
        {
            PuertoImpresora = Puerto;
            Mi_Enlace = new TFHKADIR.Tfhka(Puerto);
        }

        public string PuertoImpresora
        {
            get { return puertoImpresora; }
            set { puertoImpresora = value; }
        }

        #endregion Inicializacion

        #region metodos externos

        /// <summary>
        /// Muestra el modelo de la impresora fiscal, normalmente es un
        /// string que empieza con la palabra "TF", ya que las impresoras 
        /// fiscales con el protocolo enviado por HKA empiezan con estas
        /// letras.
        /// </summary>
        /// <returns>string con el modelo de la impresora fiscal</returns>
        public override string Modelo()
        {
            return "TFHKVENDT230";
        }

        /// <summary>Envía un comando a la impresora y retorna el estado
        /// del puerto de la impresora
        /// </summary>
        /// <returns>true o false</returns>
        public override string Modelo2()
        {
            // Only the SendCmd result is reported, as the text "True" or "False"; nothing the
            // printer answers is read back.
            lcadena = "201000000003000";
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status.ToString();
        }

        /// <summary>Esta función emite la reducción Z de la impresora fiscal, es
        /// decir, el proceso de cierre fiscal del dia. Retorna True si la función
        /// reconoce que se puede hacer la impresión y False si la función consigue
        /// algún error.
        /// </summary>
        /// <returns>True o False</returns>
        public override bool ReporteZ()
        {
            //Damos el mensage de reducción de Z
            port_status = Mi_Enlace.SendCmd("I0Z");

            //Esperamos 40 segundos
            Thread.Sleep(40000);
            return port_status;
        }

        /// <summary>Esta función emite la reducción X de la impresora fiscal, es
        /// decir, el proceso de cierre auxiliar del dia. Retorna True si la función
        /// reconoce que se puede hacer la impresión y false si la función consigue
        /// algún error.
        /// </summary>
        /// <returns>True o False</returns>
        public override bool ReporteX()
        {
            //Damos el mensage de reducción de X
            port_status = Mi_Enlace.SendCmd("I0X");
            return port_status;
        }

        /// <summary>Esta función manda a imprimir el encabezado de la factura, el
        /// cual esta compuesto por el nombre del cliente, su rif o número de C.I.,
        /// la dirección de esa persona y su número de teléfono. Retorna True si la 
        /// función reconoce que se puede hacer la impresión y false si la función 
        /// consigue algún error.
        /// </summary>
        /// <param name="cliente">Lugar que indica el nombre del cliente</param>
        /// <param name="rif">Número de Rif o C.I. para el encabezado de la factura</param>
        /// <param name="direccion">Dirección del cliente</param>
        /// <param name="telefono">Teléfono del cliente</param>
        /// <returns>True o False</returns>
        public override bool EncabezadoFactura(
            string cliente, string rif, string direccion, string telefono, string Nfact_profit)
        {
            string auxiliar = "";

            #region cabecera_tfhka

            // The link is closed and reopened on PuertoImpresora before the header, so each
            // document starts on a fresh connection to the configured port.
            Mi_Enlace.CloseFpctrl();
            Mi_Enlace.OpenFpctrl(PuertoImpresora);

            // A direccion that contains "<custom>" in any letter case is parsed as XML and
            // replaces the client, rif, address and phone layout; otherwise the fixed layout below
            // is used.
            if(!direccion.ToLower().Contains("<custom>".ToLower()))
            {
            
                // A client name longer than 30 characters is split: the first 30 go into the "iS*"
                // field and the rest onto the next header line.
                if(cliente.Length > 30)
                {
                    auxiliar = cliente.Substring(0, 30);
                    lcadena = "iS*" + auxiliar;
                    port_status = Mi_Enlace.SendCmd(lcadena);

                    lcadena = "i01" + cliente.Substring(30, 
                        cliente.Length - 30);
                    port_status = Mi_Enlace.SendCmd(lcadena);

                    lcadena = "iR*" + rif;
                    port_status = Mi_Enlace.SendCmd(lcadena);

                    // The full address goes on this line; when it is longer than 34 characters,
                    // the part from character 34 on is sent again on the next line.
                    lcadena = "i02Dirc: " + direccion;
                    port_status = Mi_Enlace.SendCmd(lcadena);

                    if(direccion.Length > 34)
                    {
                        lcadena = "i03" + direccion.Substring(34, 
                            direccion.Length - 34);
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "i04Tlf: " + telefono;
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        // port_status holds only the result of the last command sent, so an
                        // earlier header line that failed does not show in the return value.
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
                    // With a name of 30 characters or fewer the whole name fits in "iS*", and the
                    // free header lines start at i01.
                    lcadena = "iS*" + cliente;
                    port_status = Mi_Enlace.SendCmd(lcadena);

                    lcadena = "iR*" + rif;
                    port_status = Mi_Enlace.SendCmd(lcadena);

                    lcadena = "i01Dirc: " + direccion;
                    port_status = Mi_Enlace.SendCmd(lcadena);

                    if(direccion.Length > 34)
                    {
                        lcadena = "i02" + direccion.Substring(34, 
                            direccion.Length - 34);
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "i03Tlf: " + telefono;
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "i04Numero: " + Nfact_profit;
                        port_status = Mi_Enlace.SendCmd(lcadena);

                    }
                    else
                    {
                        // In this branch the phone and number lines go to i05 and i06.
                        lcadena = "i05Tlf: " + telefono;
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "i06Numero: " + Nfact_profit;
                        port_status = Mi_Enlace.SendCmd(lcadena);
                    }

                }

            }
            else
            {
                // XDocument.Parse throws on malformed XML, and Element("custom") must exist at the
                // root or the query throws a NullReferenceException.
                var XConfig = XDocument.Parse(direccion);
                int linea = 1;
                int linea_desc = 1;

                // Every "linea" element under custom/I105 becomes one header line, in document
                // order: the first as the client ("iS*"), the third as the RIF ("iR*"), and the
                // others as "i" plus a two digit count of their own, from 01.
                var encabezado = from elements in XConfig.Element("custom").Descendants("I105").Descendants("linea")
                                 select elements;

                foreach (XElement item in encabezado)
                {
                    if(linea == 1)
                        lcadena = "iS*" + item.Value;
                    else if (linea == 3)
                        lcadena = "iR*" + item.Value;
                    else
                    {
                        lcadena = "i" + linea_desc.ToString("0#") + item.Value;
                        linea_desc++;
                    }
                        
                    port_status = Mi_Enlace.SendCmd(lcadena);
                    linea++;
                }
                        
            }

            #endregion cabecera_tfhka

            // When the XML has no "linea" elements nothing is sent, and the value left in
            // port_status by an earlier call is returned.
            return port_status;

        }

        /// <summary>
        /// This overload sends nothing to the printer and always reports success.
        /// </summary>
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string tipo, string ncf, string exonerado)
        {
            return true;
        }

        /// <summary>Esta función manda a imprimir el encabezado de una devolución
        /// el cual esta compuesto por el nombre del cliente, su rif o número de C.I.,
        /// la dirección de esa persona y su número de teléfono. Retorna True si la 
        /// función reconoce que se puede hacer la impresión y false si la función 
        /// consigue algún error. Esta función es exclusiva para impresoras fiscales 
        /// que tengan función independiente para facturas y devoluciones.
        /// </summary>
        /// <param name="cliente">Lugar que indica el nombre del cliente</param>
        /// <param name="rif">Número de Rif o C.I. para el encabezado de la factura</param>
        /// <param name="direccion">Dirección del cliente</param>
        /// <param name="telefono">Teléfono del cliente</param>
        /// <returns>True o False</returns>
        public override bool EncabezadoDevolucion(
            string cliente, string rif, string direccion, string telefono, string Nfact_profit,
            string fechafact, string serial, string Ndevol)
        {
            #region devolucion_tfhka

            // The link is reopened here as well, so a credit note does not depend on the state
            // left by a previous document.
            Mi_Enlace.CloseFpctrl();
            Mi_Enlace.OpenFpctrl(PuertoImpresora);
            if(!direccion.ToLower().Contains("<custom>".ToLower()))
            {
                if(cliente.Length > 30)
                {
                    lcadena = "iS*" + cliente.Substring(0, 30);
                    port_status = Mi_Enlace.SendCmd(lcadena);

                    lcadena = "i01" + cliente.Substring(30, 
                        cliente.Length - 30);
                    port_status = Mi_Enlace.SendCmd(lcadena);

                    lcadena = "iR*" + rif;
                    port_status = Mi_Enlace.SendCmd(lcadena);

                    lcadena = "i02Dirc: " + direccion;
                    port_status = Mi_Enlace.SendCmd(lcadena);

                    if(direccion.Length > 34)
                    {
                        lcadena = "i03" + direccion.Substring(34, 
                            direccion.Length - 34);
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "i04Tlf: " + telefono;
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        // The printer serial goes in "iI*", the affected invoice number in "iF*"
                        // and the credit-note number on a free line, each trimmed of blanks.
                        lcadena = "iI*" + serial.Trim();
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "iF*" + Nfact_profit.Trim();
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "i05Dev: " + Ndevol.Trim();
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        // fechafact must have at least 10 characters or Substring throws; a space
                        // is inserted between its first ten characters and the rest.
                        lcadena = "iD*" + fechafact.Substring(0, 10) + " " +
                            fechafact.Substring(10, fechafact.Length - 10);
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

                        lcadena = "iD*" + fechafact.Substring(0, 10) + " " +
                            fechafact.Substring(10, fechafact.Length - 10);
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

                    if(direccion.Length > 34)
                    {
                        lcadena = "i02" + direccion.Substring(34, 
                            direccion.Length - 34);
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "i03Tlf: " + telefono;
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "iI*" + serial.Trim();
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "iF*" + Nfact_profit.Trim();
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "i04Dev: " + Ndevol.Trim();
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "iD*" + fechafact.Substring(0, 10) + " " +
                            fechafact.Substring(10, fechafact.Length - 10);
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

                        lcadena = "iD*" + fechafact.Substring(0, 10) + " " +
                            fechafact.Substring(10, fechafact.Length - 10);
                        port_status = Mi_Enlace.SendCmd(lcadena);
                    }

                }

            }
            else
            {
                // This is the same XML header handling as EncabezadoFactura.
                var XConfig = XDocument.Parse(direccion);
                int linea = 1;
                int linea_desc = 1;

                var encabezado = from elements in XConfig.Element("custom").Descendants("I105").Descendants("linea")
                                 select elements;

                foreach (XElement item in encabezado)
                {
                    if(linea == 1)
                        lcadena = "iS*" + item.Value;
                    else if (linea == 3)
                        lcadena = "iR*" + item.Value;
                    else
                    {
                        lcadena = "i"  + linea_desc.ToString("0#") + item.Value;
                        linea_desc++;
                        }
                        
                    port_status = Mi_Enlace.SendCmd(lcadena);
                    linea++;
                }
                   
            }
            #endregion devolucion_tfhka

            return port_status;

        }

        /// <summary>
        /// This overload sends nothing to the printer and always reports success.
        /// </summary>
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, 
            string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol, string tipo, string ncf, string ncf_afec, string exonerado, string Nfac_afec)
        {
            return true;
        }

        /// <summary>Esta función manda a imprimir los cargos y descuentos normales 
        /// de los productos. Para estas no se le hace ningún cargo o descuento al 
        /// total general de la factura, sencillamente lo imprime por renglón.
        /// Retorna True si la función reconoce que se puede hacer la impresión y 
        /// false si la función consigue algún error.
        /// </summary>
        /// <param name="tasa">Cadena de la tasa a cobrar el impuesto</param>
        /// <param name="cantidad">Cantidad en decimal</param>
        /// <param name="precio">Precio en (decimal) del renglón</param>
        /// <param name="descripcion">Descricción del producto (máximo 30 letras)</param>
        /// <param name="descuento">Descuento si lo hay, si no, pasar un 0</param>
        /// <returns>True o False</returns>
        public override bool RenglonesFactura(
            string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento,
            decimal montoDescuento, Dictionary<string, string> ComandoAux)
        {
            #region factura_tfhka

            //comando tfhka
            string inicio_cadena = "00000000";
            string total_cadena = "0000000000";
            decimal total_pagar_decimal = 0;    //variable que almacenara el total a pagar
            double total_pagar_dou = 0;         //variable que almacenara el total a pagar

            //variable de descuento pequeña replicada
            string auxiliar = "0000";

            int decimales_d = 0;
            int entero_desc = 0;
            string exponente = string.Empty;
            string parte_desc = string.Empty;

            decimal tasa_iva;

            int DecimalesCantidad = 2;
            int Decimal_aux = 1; // para Format
            int Cant_digitosPrecio = 10;
            int Cant_digitosMontos = 8;
            int decimalesPrecio = 0; // decimales del precio.
            int decimalesCantidad = 2; //decimales de la cantidad.
            int DecimalesCantidad_aux; // valor de la parte decimal del monto.
            string signoCantidad = "";
            string signoPrecio = "";

            System.Text.StringBuilder sbMonto = new System.Text.StringBuilder("");
            System.Text.StringBuilder sbCantidad = new System.Text.StringBuilder("");
            System.Text.StringBuilder sbDecimalesCantidad = new System.Text.StringBuilder("");


            // When ComandoAux has entries, the tax string is skipped: "TASA" is used as the raw
            // command prefix and "FLAG1" sets the printer's decimal mode.
            if (ComandoAux.Count > 0)
            {
                // If ComandoAux has entries but no "TASA", the item goes out exempt.
                if (ComandoAux.ContainsKey("TASA"))
                    lcadena = ComandoAux["TASA"].ToString();
                else
                    lcadena = " ";

                if (ComandoAux.ContainsKey("FLAG1"))
                    DecimalesCantidad = Convert.ToInt32(ComandoAux["FLAG1"].ToString());
            }
            else
            {
                // The numeric rates 12 and 16 map to "!", 8 to a double quote and 22 to "#"; any
                // other number, or text that is not one of those three marks, maps to a blank.
                if (decimal.TryParse(tasa, out tasa_iva))
                {
                    if(tasa_iva == 12M || tasa_iva == 16M)
                        lcadena = "!";
                    else if(tasa_iva == 8M)
                        lcadena = "\"";
                    else if(tasa_iva == 22M)
                        lcadena = "#";
                    else
                        lcadena = " ";
                }
                else if(tasa.Trim() == "!" || 
                        tasa.Trim() == "\"" ||
                        tasa.Trim() == "#")
                {
                    lcadena = tasa.Trim();
                }
                else
                {
                    lcadena = " ";
                }


            }

            // The quantity always uses 3 decimals, whatever FLAG1 says; FLAG1 only changes the
            // field widths and the price decimals.
            decimalesCantidad = 3;

            // asignar longitudes maximas a Cantidd, Precio y Descuento, dependiendo si los decimales son 2, 3.
            if (DecimalesCantidad == 3)
            {
                Cant_digitosPrecio = 16;
                Cant_digitosMontos = 17;
                decimalesPrecio = 2;
                signoPrecio = "";
                signoCantidad = "";
            }
            else
            {
                Cant_digitosPrecio = 10;
                Cant_digitosMontos = 8;
                decimalesPrecio = DecimalesCantidad;
                signoPrecio = "";
                signoCantidad = "";
            }




            #region "Montos"

            // asignar  el valor para aumentar 0 a los decimales en Format.
            Decimal_aux = int.Parse("1" + "".PadRight(decimalesCantidad,'0'));

            // Example: a quantity of 2.5 in the default mode gives integer part "2" and 500
            // thousandths, padded to "00002500". Digits past the third decimal are truncated, not
            // rounded.
            long montoLong = (long)decimal.Truncate(cantidad);
            string montoInt = Convert.ToString(montoLong).Trim();
            DecimalesCantidad_aux = (int)decimal.Truncate((cantidad - montoLong) * Decimal_aux);
            // PadLeft throws if the integer part and decimals together are longer than the field,
            // so in 8-digit mode the quantity must stay below 100000.
            sbMonto.Append("".PadLeft(Cant_digitosMontos - (montoInt.Length + decimalesCantidad), '0'));
            sbMonto.Append(montoInt);

            if (DecimalesCantidad_aux == 0)
            {
                sbDecimalesCantidad.Append("".PadRight(decimalesCantidad, '0'));
            }
            else
            {
                sbDecimalesCantidad.Append("".PadLeft(decimalesCantidad - Convert.ToString(DecimalesCantidad_aux).Trim().Length, '0'));
                sbDecimalesCantidad.Append(Convert.ToString(DecimalesCantidad_aux).Trim());
            }

            sbMonto.Append(sbDecimalesCantidad);
            

            string parte_entera = signoCantidad + sbMonto.ToString();
            // Both builders are emptied because they are reused for the price field.
            sbMonto.Length = 0;
            sbMonto.Capacity = 0;
            sbDecimalesCantidad.Length = 0;
            sbDecimalesCantidad.Capacity = 0;

            // asignar  el valor para aumentar 0 a los decimales en Format.
            Decimal_aux = int.Parse("1" + "".PadRight(decimalesPrecio, '0'));

            // Example: a price of 12.34 with 2 decimals in 10-digit mode gives "0000001234". With
            // FLAG1 = 0 the decimals are dropped and 12.34 gives "0000000012".
            montoLong = (long)decimal.Truncate(precio);
            montoInt = Convert.ToString(montoLong).Trim();

            DecimalesCantidad_aux = (int)decimal.Truncate((precio - montoLong) * Decimal_aux);

            // llenar lo sobrante que queda dependiendo de la longitud máxima de la parte Entera de Precio con 0, y luego la parte Entera de Precio
            sbMonto.Append("".PadLeft(Cant_digitosPrecio - (montoInt.Length + decimalesPrecio), '0'));
            sbMonto.Append(montoInt);

            // Parte decimales de Precio
            if (decimalesPrecio == 0)
            {
                sbDecimalesCantidad.Append("");
            }
            else
            {
                if (DecimalesCantidad_aux == 0)
                {
                    sbDecimalesCantidad.Append("".PadRight(decimalesPrecio, '0'));
                }
                else
                {
                    sbDecimalesCantidad.Append("".PadLeft(decimalesPrecio - Convert.ToString(DecimalesCantidad_aux).Trim().Length, '0'));
                    sbDecimalesCantidad.Append(Convert.ToString(DecimalesCantidad_aux).Trim());
                }
            }

            sbMonto.Append(sbDecimalesCantidad);

            string parte_entera_precio = signoPrecio + sbMonto.ToString();

            total_pagar_decimal = cantidad * 1000;
            inicio_cadena += total_pagar_decimal.ToString();
            total_cadena += total_pagar_dou.ToString();

            // The description is padded to 37 characters and then cut to 36, so the item field
            // always has exactly 36 characters.
            descripcion = descripcion.Trim().PadRight(37,' ');

            // The item command is the tax mark, then the price field, then the quantity field,
            // then the description, with no separators.
            lcadena = lcadena + parte_entera_precio + parte_entera + 
                (descripcion.Length > 36 ? descripcion.Substring(0, 36) : descripcion);
            port_status = Mi_Enlace.SendCmd(lcadena);

            #endregion "Montos"

            // The item discount is sent as "p-" plus two integer digits and two hundredths digits:
            // 5.5 gives "p-0550". A value of 100 or more produces more than four digits.
            if(descuento > 0)
            {
                entero_desc = (int)decimal.Truncate(descuento);
                decimales_d = (int)decimal.Truncate((descuento - entero_desc) * 100);
                parte_desc = string.Format("{0:00}", entero_desc);
                parte_desc += string.Format("{0:00}", decimales_d);

                // auxiliar is computed here but is not part of the command that is sent.
                descuento = descuento * 100;
                auxiliar = descuento.ToString();
                auxiliar = "0000" + auxiliar;

                lcadena = "p-";

                lcadena += parte_desc;

                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            #endregion factura_tfhka

            return port_status;
        }

        /// <summary>Esta función manda a imprimir los cargos y descuentos normales 
        /// de los productos de una devolución. Para estas no se le hace ningún cargo 
        /// o descuento al  total general, sencillamente lo imprime por renglón.
        /// Retorna True si la función reconoce que se puede hacer la impresión y 
        /// false si la función consigue algún error.
        /// </summary>
        /// <param name="tasa">Cadena de la tasa a cobrar el impuesto</param>
        /// <param name="cantidad">Cantidad en decimal</param>
        /// <param name="precio">Precio en (decimal) del renglón</param>
        /// <param name="descripcion">Descricción del producto (máximo 30 letras)</param>
        /// <param name="descuento">Descuento si lo hay, si no, pasar un 0</param>
        /// <returns>True o False</returns>
        public override bool RenglonesDevolucion(
            string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento,
            Dictionary<string, string> ComandoAux)
        {
            #region devolucion_tfhka

            //comando tfhka
            string inicio_cadena = "00000000";
            string total_cadena = "0000000000";
            decimal total_pagar_decimal = 0; //variable que almacenara el total a pagar
            double total_pagar_dou = 0; //variable que almacenara el total a pagar

            //variable de descuento pequeña replicada
            string auxiliar = "0000";

            int decimales_d = 0;
            int entero_desc = 0;
            string exponente = string.Empty;
            string parte_desc = string.Empty;

            decimal tasa_iva;

            int DecimalesCantidad = 2;
            int Decimal_aux = 1; // para Format
            int Cant_digitosPrecio = 10;
            int Cant_digitosMontos = 8;
            int decimalesPrecio = 0; // decimales del precio.
            int decimalesCantidad = 2; //decimales de la cantidad.
            int DecimalesCantidad_aux; // valor de la parte decimal del monto.
            string signoCantidad = "";
            string signoPrecio = "";

            System.Text.StringBuilder sbMonto = new System.Text.StringBuilder("");
            System.Text.StringBuilder sbCantidad = new System.Text.StringBuilder("");
            System.Text.StringBuilder sbDecimalesCantidad = new System.Text.StringBuilder("");


            // This is the same ComandoAux handling as RenglonesFactura. Without it, the tax rate
            // selects the credit-note prefixes "d1", "d2" or "d3", and "d0" is used for any other
            // rate.
            if (ComandoAux.Count > 0)
            {
                if (ComandoAux.ContainsKey("TASA"))
                    lcadena = ComandoAux["TASA"].ToString();
                else
                    lcadena = "d0";

                if (ComandoAux.ContainsKey("FLAG1"))
                    DecimalesCantidad = Convert.ToInt32(ComandoAux["FLAG1"].ToString());
            }
            else
            {
                // lcadena es el indicador de IVA
                if (decimal.TryParse(tasa, out tasa_iva))
                {
                    if (tasa_iva == 12M || tasa_iva == 16M)
                        lcadena = "d1";
                    else if (tasa_iva == 8M)
                        lcadena = "d2";
                    else if (tasa_iva == 22M)
                        lcadena = "d3";
                    else
                        lcadena = "d0";
                }
                else if (tasa.Trim() == "d1" ||
                        tasa.Trim() == "d2" ||
                        tasa.Trim() == "d3")
                {
                    lcadena = tasa.Trim();
                }
                else
                {
                    lcadena = "d0";
                }


            }

            // The field layout below matches RenglonesFactura, so returned items are encoded
            // exactly like invoice items.
            decimalesCantidad = 3;

            // asignar longitudes maximas a Cantidd, Precio y Descuento, dependiendo si los decimales son 2, 3.
            if (DecimalesCantidad == 3)
            {
                Cant_digitosPrecio = 16;
                Cant_digitosMontos = 17;
                decimalesPrecio = 2;
                signoPrecio = "";
                signoCantidad = "";
            }
            else
            {
                Cant_digitosPrecio = 10;
                Cant_digitosMontos = 8;
                decimalesPrecio = DecimalesCantidad;
                signoPrecio = "";
                signoCantidad = "";
            }




            #region "Montos"

            // asignar  el valor para aumentar 0 a los decimales en Format.
            Decimal_aux = int.Parse("1" + "".PadRight(decimalesCantidad,'0'));

            long montoLong = (long)decimal.Truncate(cantidad);
            string montoInt = Convert.ToString(montoLong).Trim();
            DecimalesCantidad_aux = (int)decimal.Truncate((cantidad - montoLong) * Decimal_aux);
            sbMonto.Append("".PadLeft(Cant_digitosMontos - (montoInt.Length + decimalesCantidad), '0'));
            sbMonto.Append(montoInt);

            if (DecimalesCantidad_aux == 0)
            {
                sbDecimalesCantidad.Append("".PadRight(decimalesCantidad, '0'));
            }
            else
            {
                sbDecimalesCantidad.Append("".PadLeft(decimalesCantidad - Convert.ToString(DecimalesCantidad_aux).Trim().Length, '0'));
                sbDecimalesCantidad.Append(Convert.ToString(DecimalesCantidad_aux).Trim());
            }

            sbMonto.Append(sbDecimalesCantidad);
            string parte_entera = signoCantidad + sbMonto.ToString();
            sbMonto.Length = 0;
            sbMonto.Capacity = 0;
            sbDecimalesCantidad.Length = 0;
            sbDecimalesCantidad.Capacity = 0;

            // asignar  el valor para aumentar 0 a los decimales en Format.
            Decimal_aux = int.Parse("1" + "".PadRight(decimalesPrecio, '0'));

            montoLong = (long)decimal.Truncate(precio);
            montoInt = Convert.ToString(montoLong).Trim();

            DecimalesCantidad_aux = (int)decimal.Truncate((precio - montoLong) * Decimal_aux);

            // llenar lo sobrante que queda dependiendo de la longitud máxima de la parte Entera de Precio con 0, y luego la parte Entera de Precio
            sbMonto.Append("".PadLeft(Cant_digitosPrecio - (montoInt.Length + decimalesPrecio), '0'));
            sbMonto.Append(montoInt);

            // Parte decimales de Precio
            if (decimalesPrecio == 0)
            {
                sbDecimalesCantidad.Append("");
            }
            else
            {
                if (DecimalesCantidad_aux == 0)
                {
                    sbDecimalesCantidad.Append("".PadRight(decimalesPrecio, '0'));
                }
                else
                {
                    sbDecimalesCantidad.Append("".PadLeft(decimalesPrecio - Convert.ToString(DecimalesCantidad_aux).Trim().Length, '0'));
                    sbDecimalesCantidad.Append(Convert.ToString(DecimalesCantidad_aux).Trim());
                }
            }

            sbMonto.Append(sbDecimalesCantidad);

            string parte_entera_precio = signoPrecio + sbMonto.ToString();

            total_pagar_decimal = cantidad * 1000;
            inicio_cadena += total_pagar_decimal.ToString();
            total_cadena += total_pagar_dou.ToString();

            descripcion = descripcion.Trim().PadRight(37,' ');

            lcadena = lcadena + parte_entera_precio + parte_entera + 
                (descripcion.Length > 36 ? descripcion.Substring(0, 36) : descripcion);
            port_status = Mi_Enlace.SendCmd(lcadena);

            #endregion "Montos"

            if(descuento > 0)
            {
                entero_desc = (int)decimal.Truncate(descuento);
                decimales_d = (int)decimal.Truncate((descuento - entero_desc) * 100);
                parte_desc = string.Format("{0:00}", entero_desc);
                parte_desc += string.Format("{0:00}", decimales_d);

                descuento = descuento * 100;
                auxiliar = descuento.ToString();
                auxiliar = "0000" + auxiliar;
                lcadena = "p-";
                lcadena += parte_desc;
                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            #endregion devolucion_tfhka

            return port_status;

        }

        /// <summary>Esta función cierra la factura cuando los totales son parciales.
        /// Retorna True si la función reconoce que se puede hacer la impresión y 
        /// false si la función consigue algún error. Ésta función al igual que la 
        /// función RenglonesFactura trabaja directamente con el apuntador del 
        /// objeto, osea, esas dos funciones unidas permiten el manejo completo
        /// de la impresora fiscal para las facturas de parciales.
        ///</summary>
        /// <param name="descuento">Total general de descuento efectuado a la factura</param>
        /// <param name="recargo">Total general de recargo efectuado a la factura</param>
        /// <returns>True o False</returns>
        public override bool CierreFacturaParcial3085(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            #region factura_tfhka

            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);

            #endregion factura_tfhka
        }

        public override bool CierreFacturaParcial(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            #region factura_tfhka

            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);

            #endregion factura_tfhka
        }


        /// <summary>
        /// Descuento and recargo are netted into one global adjustment. The larger of the two sets
        /// the sign: 3 surcharge and 10 discount send "p-0700". Equal non-zero values send
        /// "p-0000".
        /// </summary>
        public override bool CierreFacturaParcialInterno(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo, string MensajeFooter)
        {
            #region factura_tfhka

            //variable de descuento pequeña replicada
            int decimales_d = 0;
            int entero_desc = 0;
            string parte_desc = string.Empty;

            //Mientras haya descuentos o recargos que informar
            if(descuento > 0 || recargo > 0)
            {
                // Command "3" is sent before the global adjustment and only when there is one to
                // send.
                lcadena = "3";
                port_status = Mi_Enlace.SendCmd(lcadena);

                if(recargo > descuento)
                {
                    lcadena = "p+";
                    recargo = recargo - descuento;
                }
                else
                {
                    lcadena = "p-";
                    recargo = descuento - recargo;
                }

                entero_desc = (int)decimal.Truncate(recargo);
                decimales_d = (int)decimal.Truncate((recargo - entero_desc) * 100);
                parte_desc = string.Format("{0:00}", entero_desc);
                parte_desc += string.Format("{0:00}", decimales_d);

                string auxiliar = "0000";
                recargo = recargo * 100;
                auxiliar = recargo.ToString();
                auxiliar = "0000" + auxiliar;

                lcadena = lcadena + parte_desc;
                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            // The two legend lines are printed only when MensajeFooter is exactly "DECRETO3085";
            // both public closing methods pass an empty string.
            if(MensajeFooter.Equals("DECRETO3085"))
            {
                lcadena = "i00SE APLICARA REBAJA DEL I.V.A.";
                port_status = Mi_Enlace.SendCmd(lcadena);

                lcadena = "i01SEGUN DECRETO 3.085/G.0.41.239";
                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            #endregion factura_tfhka

            return port_status;
        }

        /// <summary>Esta función cierra la factura cuando los totales son a nivel total. 
        /// Retorna 1 si la impresora aceptó los pagos y el cierre, 0 si no.
        /// </summary>
        /// <returns>1 o 0</returns>
        public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor,
            string turno, string num_fac, string caja, string sucursal,
            string cajero, string totalItems, string vuelto,
            decimal totalPag, Dictionary<string, decimal> formPago)
        {
            // Amounts are turned into text so they can share one dictionary with the "FLAG1"
            // setting that CierreFacturaFinalS reads.
            Dictionary<string, string> aux = new Dictionary<string, string>();
            foreach (var item in formPago)
                aux.Add(item.Key, item.Value.ToString());

            return CierreFacturaFinalS(tipo, telef, direc, vendedor, turno, num_fac, caja, sucursal, cajero,
                totalItems, vuelto, totalPag, aux);

        }

        /// <summary>Esta función cierra la factura cuando los totales son a nivel total. 
        /// Retorna 1 si la impresora aceptó los pagos y el cierre, 0 si no.
        /// </summary>
        /// <returns>1 o 0</returns>
        private int CierreFacturaFinalS(int tipo, string telef, string direc, string vendedor,
            string turno, string num_fac, string caja, string sucursal,
            string cajero, string totalItems, string vuelto,
            decimal totalPag, Dictionary<string, string> formPago)
        {
            //variable de descuento pequeña replicada
            string auxiliar = string.Empty;
            int DecimalesCantidad = 2;
            int Decimal_aux = 1; // para Format
            int Cant_digitosMontos = 12;
            int decimalesCantidad; //valor de la parte decimal del monto.
            int DecimalesCantidad_aux = 2; // decimales de los montos.
            string formaPago = "01";
            long montoLong = 0;
            bool pagosOk = true;

            System.Text.StringBuilder sbMonto = new System.Text.StringBuilder("");
            System.Text.StringBuilder sbCantidad = new System.Text.StringBuilder("");
            System.Text.StringBuilder sbDecimalesCantidad = new System.Text.StringBuilder("");
            System.Text.StringBuilder sbParte_entera = new System.Text.StringBuilder("");
            string parte_entera = "";

            // Si tiene formas de pago
            if(formPago != null)
            {
                // FLAG1 decides the amount layout: 17 digits with 2 decimals when it is 3,
                // otherwise 12 digits with FLAG1 decimals.
                if(formPago.ContainsKey("FLAG1"))
                    DecimalesCantidad = Convert.ToInt32(formPago["FLAG1"].ToString());

                // asignar longitudes maximas dependiendo de los decimales del equipo 2 o 3
                if (DecimalesCantidad == 3)
                {
                    Cant_digitosMontos = 17;
                    DecimalesCantidad_aux = 2;
                    parte_entera = "";
                }
                else
                {
                    Cant_digitosMontos = 12;
                    DecimalesCantidad_aux = DecimalesCantidad;
                    parte_entera = "";
                }

                // asignar  el valor para aumentar 0 a los decimales en Format.
                Decimal_aux = int.Parse("1" + "".PadRight(DecimalesCantidad_aux,'0'));

                for (int i = 0; i < 3; i++)
                {
                    switch (i)
                    {
                        case 0:
                            formaPago = "02";
                            break;
                        case 1:
                            formaPago = "05";
                            break;
                        case 2:
                            formaPago = "09";
                            break;
                    }

                    // Si hay monto válido para la forma de pago
                    if (formPago.ContainsKey(formaPago) &&
                            formPago[formaPago] != null &&
                            decimal.Parse(formPago[formaPago]) > 0)
                    {
                        // Example: 150.75 in key "05" in the default mode becomes "000000015075",
                        // and the command sent is "205000000015075".
                        montoLong = (long)decimal.Truncate(decimal.Parse(formPago[formaPago]));
                        decimalesCantidad = (int)decimal.Truncate((decimal.Parse(formPago[formaPago]) - montoLong) * Decimal_aux);
                        sbMonto.Append("".PadLeft(Cant_digitosMontos - (Convert.ToString(montoLong).Trim().Length + DecimalesCantidad_aux), '0'));
                        sbMonto.Append(Convert.ToString(montoLong).Trim());

                        // Parte decimal - Montos
                        if (DecimalesCantidad_aux == 0)
                        {
                            sbDecimalesCantidad.Append("");
                        }
                        else
                        {
                            if (decimalesCantidad == 0)
                            {
                                sbDecimalesCantidad.Append("".PadRight(DecimalesCantidad_aux, '0'));
                            }
                            else
                            {
                                sbDecimalesCantidad.Append("".PadLeft(DecimalesCantidad_aux - Convert.ToString(decimalesCantidad).Trim().Length, '0'));
                                sbDecimalesCantidad.Append(Convert.ToString(decimalesCantidad).Trim());
                            }
                        }
                        sbCantidad.Append(sbDecimalesCantidad);

                        sbParte_entera.Append(parte_entera).Append(sbMonto).Append(sbCantidad);

                        pagosOk = pagosOk && Mi_Enlace.SendCmd("2" + formaPago + sbParte_entera);
                    }

                    // All builders are emptied on every pass, so an amount never carries over into
                    // the next payment code.
                    sbMonto.Length = 0;
                    sbMonto.Capacity = 0;
                    sbCantidad.Length = 0;
                    sbCantidad.Capacity = 0;
                    sbDecimalesCantidad.Length = 0;
                    sbDecimalesCantidad.Capacity = 0;
                    sbParte_entera.Length = 0;
                    sbParte_entera.Capacity = 0;
                }

            }

            // "101" is not sent after a rejected payment.
            port_status = pagosOk && Mi_Enlace.SendCmd("101");

            return port_status ? 1 : 0;
        }

        /// <summary>Esta función cierra la factura cuando los devoluciones son 
        /// en totales. Retorna True si la impresora aceptó ambos comandos.
        /// </summary>
        /// <returns>True o False</returns>
        public override bool CierreDevolucion(int tipo, string telef, string direc, string vendedor,
            string turno, string num_fac, string caja, string sucursal,
            string cajero, string totalItems, string vuelto)
        {
            #region devolucion_tfhka

            // A credit note sends "3" and then closes with "101". No payments are sent, and the
            // method returns true only if both commands succeeded.
            lcadena = "3";
            port_status = Mi_Enlace.SendCmd(lcadena);

            lcadena = "101";
            port_status = Mi_Enlace.SendCmd(lcadena) && port_status;

            #endregion devolucion_tfhka
            return port_status;

        }

        /// <summary>no usado realmente solo en Fiscal intelarsa 280HKA.
        /// </summary>
        /// <param name="cadena">Cadena a quitar</param>
        public string quita(string cadena)
        {
            return string.Empty;
        }

        /// <summary>Esta función manda a imprimir las devoluciones normales, y en el
        /// total general se le descuenta a la misma con esto. Retorna True si la 
        /// función reconoce que se puede hacer la impresión y 
        /// false si la función consigue algún error.
        /// </summary>
        /// <param name="tasa">Cadena de la tasa a cobrar el impuesto</param>
        /// <param name="cantidad">Cantidad en decimal</param>
        /// <param name="precio">Precio en (double) del renglón o de la
        /// sumatoria de los renglones</param>
        /// <param name="descripcion">Descricción del producto (máximo 30 letras)
        /// </param>
        /// <param name="descuento">Descuento si lo hay, pasar un 0</param>
        /// <returns>True o False</returns>
        public override bool DevuelveRenglon(string tasa, decimal cantidad, decimal precio,
            string descripcion, string codigo, decimal descuento)
        {
            #region devolucion_tfhka

            //comando tfhka
            string inicio_cadena = "0000000000";
            string total_cadena = "00000000";
            int total_pagar_decimal = 0;	//variable que almacenara el total a pagar
            double total_pagar_dou = 0;	//variable que almacenara el total a pagar

            int decimales_d = 0;
            int entero_desc = 0;
            string exponente = string.Empty;
            string parte_desc = string.Empty;

            lcadena = string.Empty;

            // A negative quantity is made positive, so the sign never appears in the quantity
            // field.
            if(cantidad < 0)
                cantidad = cantidad * -1;

            // Convert.ToDecimal throws when tasa is not numeric; unlike the item methods, there is
            // no fallback to a default mark here.
            decimal tasa_iva = System.Convert.ToDecimal(tasa);
            if(tasa_iva == 12M || tasa_iva == 16M)
                lcadena = "¡";
            else if(tasa_iva == 8M)
                lcadena = "¢";
            else if(tasa_iva == 22M)
                lcadena = "£";
            else
                lcadena = lcadena + (char)System.Convert.ToInt32("A0", 16);

            // The quantity is five integer digits followed by its thousandths in three digits: 2.5
            // gives "00002500".
            entero_desc = (int)decimal.Truncate(cantidad);
            decimales_d = (int)decimal.Truncate((cantidad - entero_desc) * 1000);
            parte_desc = string.Format("{0:00000}", entero_desc);
            parte_desc += string.Format("{0:000}", decimales_d);

            // The price is seven integer digits followed by two hundredths digits: 10.5 gives
            // "000001050".
            entero_desc = (int)decimal.Truncate(precio);
            decimales_d = (int)decimal.Truncate((precio - entero_desc) * 100);
            exponente = string.Format("{0:0000000}", entero_desc);
            exponente += string.Format("{0:00}", decimales_d);

            inicio_cadena = inicio_cadena + total_pagar_decimal.ToString();
            total_cadena = total_cadena + total_pagar_dou.ToString();

            // A literal "0" sits between the price and the quantity. The description is trimmed,
            // and it is cut to 120 characters when it is longer.
            lcadena = lcadena + exponente + "0" + parte_desc +
                (descripcion.Trim().Length > 120 ? descripcion.Trim().Substring(0, 120) : descripcion.Trim());
            port_status = Mi_Enlace.SendCmd(lcadena);

            #endregion devolucion_tfhka

            return port_status;
        }

        /// <summary>Limpia el buffer de la impresora fiscal para evitar posibles errores.
        /// </summary>
        public override bool LimpiaBuffer()
        {
            lcadena = "e";
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }

        /// <summary>
        /// Asigna a la factura actual la propiedad de Anulada del lado de la impresora fiscal.
        /// </summary>
        public override bool AnularFactura()
        {
            lcadena = "7";
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;

        }

        /// <summary>
        /// Abre un documento no Fiscal.
        /// </summary>
        public override bool AbreDocumentoNOFiscal()
        {
            lcadena = "800Documento No Fiscal";
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }

        /// <summary>
        /// Imprime un comentario por cada renglón en un documento no Fiscal.
        /// </summary>
        public override bool RenglonDocumentoNOFiscal(string linea)
        {
            lcadena = "800" + linea;
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }

        /// <summary>
        /// Cierra un documento NO fiscal.
        /// </summary>
        public override bool CierreDocumentoNOFiscal(string linea)
        {
            lcadena = "810" + linea;
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }

        /// <summary>
        /// Retorna una cadena del contador del ultimo número Zetta (Ultimo Z)
        /// que se consiga en la impresora fiscal.
        /// </summary>
        /// <returns>Numero de Zetta</returns>
        public override string UltimoZ()
        {
            // The S1 status is written to nombre.txt in the working directory; the counters are
            // read at fixed positions of its first line.
            port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            StreamReader archivo = new StreamReader("nombre.txt");
            string ultimo = null;
            ultimo = archivo.ReadLine();
            archivo.Close();

            // The line must have at least 80 characters, or Substring throws.
            return ultimo.Substring(72, 8);
        }

        /// <summary>
        /// Retorna una cadena del contador del ultimo número de factura 
        /// fiscal que se consiga en la impresora fiscal.
        /// </summary>
        /// <returns>Número (string) del contador de la última
        /// factura fiscal emitida</returns>
        public override string UltimaFactura()
        {
            port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            StreamReader archivo = new StreamReader("nombre.txt");
            string ultimo = null;
            ultimo = archivo.ReadLine();
            archivo.Close();

            return ultimo.Substring(20, 8);

        }

        /// <summary>
        /// Retorna una cadena del serial de la impresora fiscal.
        /// </summary>
        /// <returns>Serial de la impresora</returns>
        public override string SerialImpre()
        {
            port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            StreamReader archivo = new StreamReader("nombre.txt");
            string ultimo = null;
            ultimo = archivo.ReadLine();
            archivo.Close();

            // The serial is taken from the 10 characters starting at offset 91.
            return ultimo.Substring(91, 10);

        }

        /// <summary>
        /// Esta función permite saber si la impresora fiscal esta lista para
        /// aceptar impresiones o si hay un error con la impresora.
        /// </summary>
        /// <returns>True si esta bien o False si esta mal.</returns>
        public override bool ProbarConexion()
        {
            try
            {
                // The link is reopened before the check so the answer reflects the configured
                // port. Only ObjectDisposedException is turned into false; other exceptions reach
                // the caller.
                Mi_Enlace.CloseFpctrl();
                Mi_Enlace.OpenFpctrl(PuertoImpresora);

                return Mi_Enlace.CheckFprinter();
            }
            catch (ObjectDisposedException)
            {
                return false;
            }
        }

        /// <summary>
        /// Esta función simula el comando IZQUIERDA en Sql
        /// </summary>
        /// <param name="sCadena">cadena a realizar la función</param>
        /// <param name="iLongitud">Longitud de la cadena</param>
        /// <returns>string con la cadena truncada</returns>
        public string FuncionLeft(string sCadena, int iLongitud)
        {
            string cadenaDeResultado = string.Empty;

            // When the requested length is greater than the string, the result is empty rather
            // than the whole string.
            if (iLongitud > sCadena.Length)
            {
                return string.Empty;
            }
            else
            {
                for (int i = 0; i < iLongitud; i++)
                    cadenaDeResultado += sCadena[i].ToString();

                return cadenaDeResultado;
            }
        }

        /// <summary>Activa el jalado de la gaveta de dinero conectada directamente
        /// a la impresora fiscal, retorna true si la orden fue recibida por la 
        /// impresora fiscal.
        /// </summary>
        /// <returns>True o False</returns>
        public override bool AbrirGaveta()
        {
            lcadena = "w";
            return Mi_Enlace.SendCmd(lcadena);
        }

        /// <summary>
        /// Imprime un renglón NO fiscal en el recibo de factura.
        /// </summary>
        /// <param name="cadena">cadena a imprimir</param>
        /// <returns>Continua</returns>
        public override bool RenglonesComentario(string linea)
        {
            // The "@" command prints a free comment line. This method returns true even when
            // SendCmd fails.
            port_status = Mi_Enlace.SendCmd("@" + linea);
            return true;
        }

        /// <summary>
        /// Imprime comentario en el footer o pie de página de la factura.
        /// NO USADO.
        /// </summary>
        public override void imprimeComentarioFinal(string comentario, string vendedor, string turno, string num_fac, string caja, string sucursal, string supervisor, string items)
        {
            throw new NotImplementedException("imprimeComentarioFinal");
        }

        /// <summary>
        /// Esta función cierra la devolución cuando los totales son parciales.
        /// Retorna True si la función reconoce que se puede hacer la impresión y 
        /// false si la función consigue algún error. Ésta función al igual que la 
        /// función RenglonesDevolucion trabaja directamente con el apuntador del 
        /// objeto, osea, esas dos funciones unidas permiten el manejo completo
        /// de la impresora fiscal para las facturas de parciales en notas de 
        /// crédito
        /// </summary>
        /// <param name="descuento">Total general de descuento de
        /// la devolucion (decimal)</param>
        /// <param name="recargo">Total general de recargo de
        /// la devolución (decimal)</param>
        /// <returns>True o False</returns>
        public override bool CierreDevolucionParcial(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo)
        {
            #region devolucion_tfhka

            //variable de descuento pequeña replicada
            int decimales_d = 0;
            int entero_desc = 0;
            string parte_desc = string.Empty;

            //Mientras haya descuentos o recargos que informar
            if(descuento > 0 || recargo > 0)
            {
                lcadena = "3";
                port_status = Mi_Enlace.SendCmd(lcadena);

                // This uses the same netting as CierreFacturaParcialInterno: the larger of recargo
                // and descuento sets "p+" or "p-", and the difference is sent as four digits.
                if(recargo > descuento)
                {
                    lcadena = "p+";
                    recargo = recargo - descuento;
                }
                else
                {
                    lcadena = "p-";
                    recargo = descuento - recargo;
                }

                entero_desc = (int)decimal.Truncate(recargo);
                decimales_d = (int)decimal.Truncate((recargo - entero_desc) * 100);
                parte_desc = string.Format("{0:00}", entero_desc);
                parte_desc += string.Format("{0:00}", decimales_d);

                string auxiliar = "0000";
                recargo = recargo * 100;
                auxiliar = recargo.ToString();
                auxiliar = "0000" + auxiliar;

                lcadena = lcadena + parte_desc;
                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            #endregion devolucion_tfhka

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

        /// <summary>
        /// Retorna un short con el tipo de comentario en renglón de la impresora.
        /// 0 = no maneja comentarios en renglón
        /// 1 = maneja comentario antes del renglón (simple)
        /// 2 = maneja comentario antes del renglón (no simple)
        /// 3.=   maneja comentario antes del renglón y despues del renglón
        /// </summary>
        /// <returns>int</returns>
        public override short TipoComentarioRenglon()
        {
            return 1;
        }

        public override string UltimaNC()
        {
            port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            StreamReader archivo = new StreamReader("nombre.txt");
            string ultimo = null;
            ultimo = archivo.ReadLine();
            archivo.Close();

            // The last credit-note counter is the 8 characters starting at offset 46 of the S1
            // line.
            return ultimo.Substring(46, 8);
        }

        public override bool ReimprimirFactura(string sNumeroFiscal)
        {
            // sNumeroFiscal needs at least 8 characters. Its first character is skipped, and the
            // next seven are sent twice after "RF".
            sNumeroFiscal = sNumeroFiscal.Substring(1, 7);
            lcadena = "RF" + sNumeroFiscal + sNumeroFiscal;
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }

        public override bool ReimprimirNotaDeCredito(string sNumeroFiscal)
        {
            // Same rule as ReimprimirFactura, using the "RC" command.
            sNumeroFiscal = sNumeroFiscal.Substring(1, 7);
            lcadena = "RC" + sNumeroFiscal + sNumeroFiscal;
            port_status = Mi_Enlace.SendCmd(lcadena);
            return port_status;
        }
        /// <summary>
        /// Hablitar o deshabilitar opciones de la clase base Impresora
        /// </summary>
        /// <returns></returns>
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

        /// <summary>
        /// Precio con decimales, precio*cantidad.
        /// 0 o 100 no captura si el 3er decimal es diferente de cero.
        /// </summary>
        /// <returns></returns>
        public override bool Permite100x100DescRenglon()
        {
            return true;
        }

        /// <summary>
        /// Retorna la cantidad de decimales para las cantidades de los productos.
        /// </summary>
        /// <returns></returns>
        public override int DecimalesCantidad()
        {
            // This matches the fixed 3 quantity decimals used when building item lines.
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

        #endregion metodos externos
    }
}
