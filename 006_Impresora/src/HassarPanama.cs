/*
 * Drives a fiscal printer through the native winfis32.dll functions. Each request is a command
 * letter followed by fields joined with the separator in lcar, handed to MandaPaqueteFiscal on the
 * handle in lhandler. No document state is kept here: each method sends its commands at once, so
 * the order of header, line and closing calls is left to the caller. Header, line, discount,
 * closing and report methods call abrir_puerto first, which reopens the port when the handle is
 * negative. Queries read the last reply with UltimaRespuesta and cut one field out of it with
 * armaCadena. Numbers travel as zero-padded digit strings with no decimal point.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using System.Runtime.InteropServices;

namespace Impresora
{
   /// <summary>
   /// Driver that sends field-separated command strings to the fiscal printer through winfis32.dll.
   /// A document, line, discount or report that the printer refuses is reported as a failure; the
   /// return codes of comment and footer lines are not checked.
   /// </summary>
   public class HassarPanama:Impresora
    {
        /// <summary>
        /// Handle returned by OpenComFiscal and passed to every native call; abrir_puerto treats a
        /// negative value as a port that did not open and replaces it.
        /// </summary>
        int lhandler;
        /// <summary>
        /// Separator placed between the command letter and each field of every command, and used by
        /// armaCadena to split the printer's replies.
        /// </summary>
        char lcar;
        char lcar2;
        [DllImport("winfis32.dll")]
        public static extern int OpenComFiscal(int port, int modo);

        [DllImport("winfis32.dll")]
        public static extern int MandaPaqueteFiscal(int nhandler, string comando);

        [DllImport("winfis32.dll")]
        public static extern int CloseComFiscal(int nhandler);

        [DllImport("winfis32.dll")]
        public static extern int SetModoMivolix();

        [DllImport("winfis32.dll")]
        public static extern int UltimaRespuesta(int nhandler,byte[] comando);

        /// <summary>
        /// Opens port 1. A negative handle from OpenComFiscal is kept as is, and the next header,
        /// line, close or report call makes abrir_puerto try again.
        /// </summary>
        public HassarPanama()
        {
            lcar = '\x1C';
            lcar2 = '\x7F';
            // Mivolix mode is selected before the port is opened.
            int x = SetModoMivolix();
            lhandler = OpenComFiscal(1, 0);

        }
        /// <summary>
        /// Text that is not "COM" followed by digits makes Convert.ToInt16 throw FormatException,
        /// and a null name throws NullReferenceException; either happens after SetModoMivolix has
        /// already run.
        /// </summary>
        public HassarPanama(string puerto)
        {
            
            lcar = '\x1C';
            lcar2 = '\x7F';
            int x = SetModoMivolix();
            // The port number is what follows "COM" in the port name: "COM3" gives 3 and "COM12"
            // gives 12.
            lhandler = OpenComFiscal(Convert.ToInt16(puerto.Replace("COM", "")), 0);


        }

        public override string[] MensajeError()
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Cuts the client name to 42 characters and the tax id to 18, then sends the '@' command
        /// with only those two fields; a zero return code from the printer means success and any
        /// other code gives false.
        /// </summary>
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit)
        {
            abrir_puerto();
            if (cliente.Length > 42)
                cliente = cliente.Substring(0, 42);
            if (rif.Length > 18)
                rif = rif.Substring(0, 18);
            // A direccion holding a <custom> block, checked case-insensitively, is parsed as XML
            // whose root must be named custom; the text of its custom/I601/linea elements
            // replaces, in order, the client, the tax id and Nfact_profit. This runs after the
            // length cuts, so values taken from the XML are sent at full length. A fourth or later
            // linea is ignored, fewer than three leave the rest unchanged, and malformed XML
            // throws XmlException.
            if (direccion.ToLower().Contains("<custom>".ToLower()))
            {
                XDocument documentoXml = XDocument.Parse(direccion);

                int i = 1;
                IEnumerable<XElement> consulta = documentoXml.Element("custom").Descendants("I601").Descendants("linea");
                foreach (var item in consulta)
                {
                    if (i == 1)
                        cliente = item.Value;
                    else if (i == 2)
                        rif = item.Value;
                    else if (i == 3)
                        Nfact_profit = item.Value;
                    i++;
                }
            }
            string factura;
            factura = "@" + lcar + cliente + lcar + rif;

            int ret;

            ret = MandaPaqueteFiscal(lhandler, factura);

            return (ret != 0) ? false : true;
        }

        /// <summary>
        /// Accepts the extended header without sending anything and reports success.
        /// </summary>
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string tipo, string ncf, string exonerado)
        {
            return true;
        }

        public override string Modelo()
        {
            return "Hassar";
        }
        public String Modelo3()
        {
            return "TEST";
        }

        public override string Modelo2()
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Sends the report command with Z and S as its fields; success means a zero return code,
        /// and no reply is read.
        /// </summary>
        public override bool ReporteZ()
        {
            abrir_puerto();
            int retorno;
            string cadena = "9" + lcar + "Z" + lcar + "S";

            retorno = MandaPaqueteFiscal(lhandler, cadena);
            return (retorno != 0) ? false : true;
        }

        /// <summary>
        /// Same report command as ReporteZ, with X in both fields.
        /// </summary>
        public override bool ReporteX()
        {
            abrir_puerto();
            int retorno;
            string cadena = "9" + lcar + "X" + lcar + "X";

            retorno = MandaPaqueteFiscal(lhandler, cadena);

            return (retorno != 0) ? false : true;
        }

        /// <summary>
        /// Builds one sale line. The price is first reduced by the percentage discount and the
        /// description cut to 20 characters. Quantity, price and tax rate are then turned into
        /// digit strings; extra decimals are truncated, not rounded.
        /// </summary>
        public override bool RenglonesFactura(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, decimal montoDescuento, Dictionary<string, string> ComandoAux)
        {
            int retorno, parteEntera, parteDecimal;
            // Example: price 100 with descuento 15 becomes 100 - 15 = 85 before formatting.
            precio = precio - ((precio * descuento) / 100);
            if (descripcion.Length > 20)
                descripcion = descripcion.Substring(0, 20);

            //Cantidad integer
            parteEntera = (int)decimal.Truncate(cantidad);
            // The quantity field is four integer digits, two decimal digits and a trailing 0, so
            // 2.5 gives 2 and 50, which becomes "0002500". Padding never cuts, so a quantity of
            // 10000 or more makes the field longer.
            parteDecimal = (int)decimal.Truncate((cantidad-parteEntera)*100);

            String cant = String.Format("{0:0000}", parteEntera);
            cant += String.Format("{0:00}", parteDecimal);
            cant += String.Format("{0:0}", 0);

            //Precio Integer
            parteEntera = (int)decimal.Truncate(precio);
            // The price field is seven integer digits and two decimal digits, so 12.345 gives 12
            // and a truncated 34, which becomes "000001234".
            parteDecimal = (int)decimal.Truncate((precio - parteEntera)*100);

            String prec = String.Format("{0:0000000}", parteEntera);
            prec += String.Format("{0:00}", parteDecimal);

            //Tasa Integer
            decimal tasadecimal = Convert.ToDecimal(tasa);
            parteEntera = (int)decimal.Truncate(tasadecimal);
            parteDecimal = (int)decimal.Truncate((tasadecimal - parteEntera) * 100);

            String tsa = String.Format("{0:00}", parteEntera);
            tsa += String.Format("{0:00}", parteDecimal);


            string renglon;
            // The sale line ends with the field M and a trailing separator; DevuelveRenglon sends
            // the same layout with a lowercase m.
            renglon = "B" + lcar + descripcion + lcar + cant + lcar + prec + lcar + tsa + lcar + "M" + lcar;

            retorno = 900000;
            abrir_puerto();
            retorno = MandaPaqueteFiscal(lhandler, renglon);

            return (retorno != 0) ? false : true;
        }

        /// <summary>
        /// Both partial-close entry points share CierreFacturaParcialInterno and pass it an empty
        /// footer message.
        /// </summary>
        public override bool CierreFacturaParcial3085(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {

            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
        }

        public override bool CierreFacturaParcial(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {

            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
        }

        /// <summary>
        /// Sends something only for a positive descuento, as one global discount command. Zero or a
        /// negative value returns true without contacting the printer; a nonzero printer code
        /// returns false.
        /// </summary>
        public override bool CierreFacturaParcialInterno(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo, string MensajeFooter)
        {
            if (descuento > 0)
            {
                string descGlobal;
                int resultado;
                System.Globalization.NumberFormatInfo valDecNumberFormat = new System.Globalization.CultureInfo("ES-VE", false).NumberFormat;

                decimal totalAPagar = descuento;

                // The percentage text is formatted with the current culture and the next field
                // with the ES-VE number format, so the two fields can carry different decimal
                // separators for the same value.
                descGlobal = "D" + lcar +  totalAPagar.ToString("0.00") + "%" + lcar + totalAPagar.ToString("0.00", valDecNumberFormat) + lcar + "D" + lcar + "1";
                abrir_puerto();
                resultado = MandaPaqueteFiscal(lhandler, descGlobal);
                if (resultado != 0)
                    return false;
            }

            return true;
        }

        /// <summary>
        /// Prefixes the address and telephone with labels and cuts each to 42 characters, which
        /// leaves at most 35 characters of the value itself. Both are printed between two dashed
        /// comment lines, and the closing command follows.
        /// </summary>
        public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<string, decimal> formPago)
        {
            direc = "Direc: " + direc;
            if (direc.Length > 42)
                direc = direc.Substring(0, 42);

            telef = "Telef: " + telef;
            if (telef.Length > 42)
                telef = telef.Substring(0, 42);

            abrir_puerto();
            string cadena = "A" + lcar + "------------------------------------------";
            int ret = MandaPaqueteFiscal(lhandler, cadena);
            cadena = "A" + lcar + direc;
            ret = MandaPaqueteFiscal(lhandler, cadena);
            cadena = "A" + lcar + telef;
            ret = MandaPaqueteFiscal(lhandler, cadena);
            cadena = "A" + lcar + "------------------------------------------";
            ret = MandaPaqueteFiscal(lhandler, cadena);
            cadena = "E" + lcar + "E";
            ret = MandaPaqueteFiscal(lhandler, cadena);

            // Only the closing command's code decides the result: 1 when it is zero, 0 otherwise.
            // The codes of the four comment lines are overwritten before this check.
            return (ret != 0) ? 0 : 1;
        }
 
        /// <summary>
        /// Prints the same footer as CierreFacturaFinal, but sends "E" with field A before the
        /// comment lines. It returns a bool decided by the last command's code alone.
        /// </summary>
        public override bool CierreDevolucion(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto)
        {
            direc = "Direc: " + direc;
            if (direc.Length > 42)
                direc = direc.Substring(0, 42);

            telef = "Telef: " + telef;
            if (telef.Length > 42)
                telef = telef.Substring(0, 42);
            abrir_puerto();
            string cadena = "E" + lcar + "A";
            int ret = MandaPaqueteFiscal(lhandler, cadena);
            cadena = "A" + lcar + "------------------------------------------";
            ret = MandaPaqueteFiscal(lhandler, cadena);
            cadena = "A" + lcar + direc;
            ret = MandaPaqueteFiscal(lhandler, cadena);
            cadena = "A" + lcar + telef;
            ret = MandaPaqueteFiscal(lhandler, cadena);
            cadena = "A" + lcar + "------------------------------------------";
            ret = MandaPaqueteFiscal(lhandler, cadena);
            cadena = "E" + lcar + "E";
            ret = MandaPaqueteFiscal(lhandler, cadena);
            return (ret != 0) ? false : true;
        }

        /// <summary>
        /// Builds the return header from client, tax id, Nfact_profit, serial and two slices of
        /// fechafact, ending with the field D. As in EncabezadoFactura, a &lt;custom&gt; direccion
        /// replaces client, tax id and Nfact_profit; here Nfact_profit does reach the printer.
        /// </summary>
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol)
        {
            abrir_puerto();
            if (cliente.Length > 42)
                cliente = cliente.Substring(0, 42);
            if (rif.Length > 18)
                rif = rif.Substring(0, 18);
            if (direccion.ToLower().Contains("<custom>".ToLower()))
            {
                XDocument documentoXml = XDocument.Parse(direccion);

                int i = 1;
                IEnumerable<XElement> consulta = documentoXml.Element("custom").Descendants("I601").Descendants("linea");
                foreach (var item in consulta)
                {
                    if (i == 1)
                        cliente = item.Value;
                    else if (i == 2)
                        rif = item.Value;
                    else if (i == 3)
                        Nfact_profit = item.Value;
                    i++;
                }
            }
            // fechafact must hold at least 15 characters: the first ten and the next five go in
            // separate fields. A shorter or null value throws before anything is sent.
            string factura = "@" + lcar + cliente + lcar + rif + lcar + Nfact_profit + lcar + serial + lcar + fechafact.Substring(0,10) + lcar + fechafact.Substring(10,5) + lcar + "D";
            int ret = MandaPaqueteFiscal(lhandler, factura); 
            return (ret != 0) ? false : true;
        }

        /// <summary>
        /// Accepts the extended return header without sending anything and reports success.
        /// </summary>
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol, string tipo, string ncf, string ncf_afec, string exonerado, string Nfac_afec)
        {
            return true;
        }
        /// <summary>
        /// Uses the same line encoding as RenglonesFactura. For example, cantidad 1, precio 20 and
        /// descuento 50 give "0001000" and "000001000", since the price is first halved to 10.
        /// </summary>
        public override bool RenglonesDevolucion(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, Dictionary<string, string> ComandoAux)
        {
            precio = precio - ((precio * descuento) / 100);
            if (descripcion.Length > 20)
                descripcion = descripcion.Substring(0, 20);
            int retorno;
            int parteEntera, parteDecimal;

            //Cantidad Integer
            parteEntera = (int)decimal.Truncate(cantidad);
            parteDecimal = (int)decimal.Truncate((cantidad -parteEntera) * 100);

            string cant = String.Format("{0:0000}", parteEntera);
            cant += String.Format("{0:00}", parteDecimal) + "0";
           
            //Precio Integer
            parteEntera = (int)decimal.Truncate(precio);
            parteDecimal = (int)decimal.Truncate((precio - parteEntera) * 100);

            string prec = String.Format("{0:0000000}", parteEntera);
            prec += String.Format("{0:00}", parteDecimal);

            //Tasa Integer
            decimal tasadecimal = Convert.ToDecimal(tasa);
            parteEntera = (int)decimal.Truncate(tasadecimal);
            parteDecimal = (int)decimal.Truncate((tasadecimal - parteEntera)*100);

            string tsa = String.Format("{0:00}", parteEntera);
            tsa+= String.Format("{0:00}", parteDecimal);


            string renglon;
            renglon = "B" + lcar + descripcion + lcar + cant + lcar + prec + lcar + tsa + lcar + "M" + lcar;
            abrir_puerto();
            retorno = MandaPaqueteFiscal(lhandler, renglon);

            return (retorno != 0) ? false : true;
        }

        /// <summary>
        /// Makes a negative quantity positive first, so -3 and 3 both give "0003000". The line then
        /// goes out with the lowercase m field instead of M.
        /// </summary>
        public override bool DevuelveRenglon(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento)
        {
            string renglon;
            int parteEntera, parteDecimal;
            int retorno;
            if (cantidad < 0)
                cantidad *= -1;

            precio = precio - ((precio * descuento) / 100);
            if (descripcion.Length > 20)
                descripcion = descripcion.Substring(0, 20);

            //Cantidad Integer
            parteEntera = (int)decimal.Truncate(cantidad);
            parteDecimal = (int)decimal.Truncate((cantidad - parteEntera) * 100);

            string cant = String.Format("{0:0000}", parteEntera);
            cant += String.Format("{0:00}", parteDecimal) + "0";

            //Precio Integer
            parteEntera = (int)decimal.Truncate(precio);
            parteDecimal = (int)decimal.Truncate((precio - parteEntera) * 100);

            string prec = String.Format("{0:0000000}", parteEntera);
            prec += String.Format("{0:00}", parteDecimal);

            //Tasa Integer
            decimal tasadecimal = Convert.ToDecimal(tasa);
            parteEntera = (int)decimal.Truncate(tasadecimal);
            parteDecimal = (int)decimal.Truncate((tasadecimal - parteEntera) * 100);

            string tsa = String.Format("{0:00}", parteEntera);
            tsa += String.Format("{0:00}", parteDecimal);

            renglon = "B" + lcar + descripcion + lcar + cant + lcar + prec + lcar + tsa  + lcar + "m" + lcar;
            abrir_puerto();
            retorno = MandaPaqueteFiscal(lhandler, renglon);

            return (retorno != 0) ? false : true;
        }

        public override bool LimpiaBuffer()
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Sends a discount-style command with fixed text, a zero amount field and the field C; any
        /// nonzero code gives false.
        /// </summary>
        public override bool AnularFactura()
        {
            int retorno;
            string cancelDesc = "D" + lcar + "Comprobante cancelado" + lcar + "0,000" + lcar + "C" + lcar + "0000";
            retorno = MandaPaqueteFiscal(lhandler, cancelDesc);
            return (retorno != 0) ? false : true;
        }

        public override bool PermiteDescRenglon()
        {
            return false;
        }

        public override bool PermiteDescGlobal()
        {
            return true;
        }

        public override bool CapacidadDevuelveRparcial()
        {
            return true;
        }

        public override bool AbreDocumentoNOFiscal()
        {
            int retorno;
            string abreNoFiscal = "H";
            retorno = MandaPaqueteFiscal(lhandler, abreNoFiscal);
            return retorno != 0 ? false : true;
        }

        public override bool RenglonDocumentoNOFiscal(string linea)
        {
            int retorno;
            int j = 0;
            retorno = 1;
            string renglon;
            string descripcion;
            for (int i = 0; i < linea.Length; i++)
            {
                if ((i % 42) == 0)
                {
                    descripcion = string.Empty;

                    descripcion = linea.Substring(j, (linea.Length - i) >= 42 ? 42 : (linea.Length - i));
                    renglon = "I" + lcar + descripcion;
                    retorno = MandaPaqueteFiscal(lhandler, renglon);
                    
                    j = i + 42;

                }
           }
            return retorno != 0 ? false : true;
        }

        public override bool CierreDocumentoNOFiscal(string linea)
        {
            int retorno;
            string abreNoFiscal = "J";
            retorno = MandaPaqueteFiscal(lhandler, abreNoFiscal);
            return retorno != 0 ? false : true;
        }

        /// <summary>
        /// UltimoZ and UltimaFactura send the same "8"/N query and read the reply into a 512-byte
        /// buffer; they differ only in the field armaCadena picks, 11 here and 7 there. The send
        /// and read codes are overwritten, so a short or empty reply shows up only as armaCadena's
        /// error text.
        /// </summary>
        public override string UltimoZ()
        {
            int retorno = 0;
            string comando;
            byte[] result = new byte[512];
            comando = "8"+lcar + "N";
            retorno = MandaPaqueteFiscal(lhandler, comando);
            retorno = UltimaRespuesta(lhandler,result);
            return armaCadena(result,11);
        }

        public override string UltimaFactura()
        {
            int retorno = 0;
            string comando;
            byte[] result = new byte[512];
            comando = "8" + lcar + "N";
            retorno = MandaPaqueteFiscal(lhandler, comando);
            retorno = UltimaRespuesta(lhandler, result);
            return armaCadena(result,7);
        }

        /// <summary>
        /// No query is sent; callers get an empty string.
        /// </summary>
        public override string UltimaNC()
        {
            return string.Empty;
        }
        /// <summary>
        /// Sends the s query and returns field 5 of the reply through armaCadena.
        /// </summary>
        public override string SerialImpre()
        {
            int retorno;
            string comando;
            String resultado = string.Empty;
            byte[] result = new byte[512];
            comando = "s";
            retorno = MandaPaqueteFiscal(lhandler, comando);
            retorno = UltimaRespuesta(lhandler, result);
            return armaCadena(result,5);
        }

        /// <summary>
        /// Only a negative code from UltimaRespuesta or an ObjectDisposedException counts as
        /// failure; the code from the send is overwritten and never checked.
        /// </summary>
        public override bool ProbarConexion()
        {
            try
            {
                int retorno = 0;
                string comando;
                byte[] result = new byte[512];
                comando = "*";
                retorno = MandaPaqueteFiscal(lhandler, comando);
                retorno = UltimaRespuesta(lhandler, result);

                return retorno < 0 ? false : true;
            }
            catch (ObjectDisposedException ex)
            {
                return false;
            }
        }

        public override bool PermiteRecargoGlobal()
        {
            return false;
        }

        /// <summary>
        /// Treats only a negative code as failure, while the document methods reject any nonzero
        /// code.
        /// </summary>
        public override bool AbrirGaveta()
        {
            int retorno;
            string comando = "{";
            retorno = MandaPaqueteFiscal(lhandler, comando);
            return retorno < 0 ? false : true;
        }

        /// <summary>
        /// Caps the text at 126 characters, which is three 42-character chunks sent as A commands;
        /// for example, 130 characters go out as 42, 42 and 42. It returns true whatever the
        /// printer answers.
        /// </summary>
        public override bool RenglonesComentario(string linea)
        {
            int retorno;
            int j = 0;
            if (linea.Length > 126)
                linea = linea.Substring(0, 126); 
            
            string comando;
            string descripcion;
            for (int i = 0; i < linea.Length; i++)
            {
                if (i % 42 == 0)
                {
                    descripcion = string.Empty;
                    descripcion = linea.Substring(j, (linea.Length - i) >= 42 ? 42 : (linea.Length - i));
                    comando = "A" + lcar + descripcion;
                    retorno = MandaPaqueteFiscal(lhandler, comando);
                    j = i + 42;
                }
            }
            return true;
        }

        public override bool ManejaComentario()
        {
            return false;
        }

        /// <summary>
        /// Sends "E" with field A first. It then prints either the custom lines or the labelled
        /// seller, shift, number, till, branch, cashier and item lines, skipping each one that is
        /// null or empty.
        /// </summary>
        public override void imprimeComentarioFinal(string comentario, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string items)
        {
            int retorno;

            string cadena = "E" + lcar + "A";
            retorno = MandaPaqueteFiscal(lhandler, cadena);

            // A <custom> comment is parsed as XML with root custom, and each custom/P601/linea is
            // printed until the first nonzero code stops printing. The labelled fields are skipped
            // in this case even when they are set.
            if (comentario.ToLower().Contains("<custom>"))
            {
                XDocument documentoXml = XDocument.Parse(comentario);
                IEnumerable<XElement> consulta = documentoXml.Element("custom").Descendants("P601").Descendants("linea");
                foreach (var item in consulta)
                {
                    cadena = "A" + lcar + item.Value;
                    retorno = MandaPaqueteFiscal(lhandler, cadena);
                    if (retorno != 0)
                        return;
                        
                }
                return;
            }

            if (!String.IsNullOrEmpty(vendedor))
            {
                cadena = "A" + lcar + "Vendedor : " + vendedor;
                retorno = MandaPaqueteFiscal(lhandler, cadena);
            }
            if (!String.IsNullOrEmpty(turno))
            {
                cadena = "A" + lcar + "Turno : " + turno;
                retorno = MandaPaqueteFiscal(lhandler, cadena);
            }
            if (!String.IsNullOrEmpty(num_fac))
            {
                cadena = "A" + lcar +  "N" + '£' + "mero : " + num_fac;
                retorno = MandaPaqueteFiscal(lhandler, cadena);
            }
            if (!String.IsNullOrEmpty(caja))
            {
                cadena = "A" + lcar + "Caja : " + caja;
                retorno = MandaPaqueteFiscal(lhandler, cadena);
            }
            if (!String.IsNullOrEmpty(sucursal))
            {
                cadena = "A" + lcar + "Sucursal : " + sucursal;
                retorno = MandaPaqueteFiscal(lhandler, cadena);
            }
            if (!String.IsNullOrEmpty(cajero))
            {
                cadena = "A" + lcar + "Cajero : " + cajero;
                retorno = MandaPaqueteFiscal(lhandler, cadena);
            }
            if (!String.IsNullOrEmpty(items))
            {
                cadena = "A" + lcar + "Items : "  + items; 
                retorno = MandaPaqueteFiscal(lhandler, cadena);
            }
        }

        public override bool ManejaComentarioFinal()
        {
            return true;
        }

        public override bool CierreDevolucionParcial(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo)
        {
            if (descuento > 0)
            {
                string descGlobal;
                int resultado;
                System.Globalization.NumberFormatInfo valDecNumberFormat = new System.Globalization.CultureInfo("ES-VE", false).NumberFormat;

                decimal totalAPagar = descuento;

                descGlobal = "D" + lcar + totalAPagar.ToString("0.00") + "%" + lcar + totalAPagar.ToString("0.00", valDecNumberFormat) + lcar + "D" + lcar + "1";
                abrir_puerto();
                resultado = MandaPaqueteFiscal(lhandler, descGlobal);
                if (resultado != 0)
                    return false;
            }
            return true;
        }

        /// <summary>
        /// Reopens on port 9 when the handle is negative and stores whatever handle comes back. A
        /// reopen that yields a negative handle leaves it negative, so the next caller tries again.
        /// Returns true in every case.
        /// </summary>
        public bool abrir_puerto()
        {
            int retorno = 0;
            if (lhandler < 0)
            {
                retorno = OpenComFiscal(9, 0);
                lhandler = retorno;
            }
            return true;
        }

        /// <summary>
        /// Copies reply bytes into a string, one char per byte, up to the first zero byte or the
        /// buffer end, then splits on lcar and returns the field at posicion. Example: "A",
        /// separator, "B", separator, "C" with posicion 1 gives "B". With fewer than posicion + 1
        /// fields, the fixed error text comes back instead of an exception.
        /// </summary>
        private string armaCadena(byte[] cadena,int posicion)
        {
            string result=string.Empty;
            byte cadena_b;
            foreach (byte item in cadena)
            {
                cadena_b = item;
                if (System.Convert.ToChar(cadena_b) == 0)
                    break;

                result = result + System.Convert.ToChar(cadena_b);
            }
            string[] respuesta = result.Split(lcar);
            if(System.Linq.Enumerable.Count(respuesta) > posicion)
                return respuesta[posicion];
            return "Error al ejecutar el comando";
        }

        public override bool ErrorEstatus()
        {
            throw new NotSupportedException();
        }

        public override short TipoComentarioRenglon()
        {
            return 3;
        }

        /// <summary>
        /// Both reprint requests report success without sending anything.
        /// </summary>
        public override bool ReimprimirFactura(string sNumeroFiscal)
        {
            return true;
        }

        public override bool ReimprimirNotaDeCredito(string sNumeroFiscal)
        {
            return true;
        }


        public override bool ReimprimeFactura()
        {
            return false;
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
        /// Two matches the two decimal digits the line methods keep in the quantity field.
        /// </summary>
        public override int DecimalesCantidad()
        {
            return 2;
        }

        public override string ModoImpre()
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// No query is sent; callers get an empty string.
        /// </summary>
        public override string TotalFactEnCurso()
        {
            return "";
        }
    }

}
