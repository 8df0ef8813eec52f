/*
 * Drives a fiscal printer through the native winfis32.dll. Each operation builds a command string,
 * joins its fields with the FS control character held in lcar, and sends it with
 * MandaPaqueteFiscal on the handle stored in lhandler; a zero result counts as success. The
 * constructors open the port, and most methods call abrir_puerto first so that a negative handle
 * is reopened before anything is sent. A sale runs through EncabezadoFactura, RenglonesFactura,
 * CierreFacturaParcial and CierreFacturaFinal in that order, and returns use the matching
 * Devolucion methods. Queries send a command, read the reply with UltimaRespuesta and pick one
 * field out of it with armaCadena.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace Impresora
{
    public class Hassar : Impresora
    {
        /// <summary>
        /// Comment text is cut to this length in RenglonesComentario, which is three printer lines
        /// of 42 characters (3 × 42 = 126).
        /// </summary>
        public int longMaxComentario = 126;
        /// <summary>
        /// Native handle returned by OpenComFiscal and passed to every MandaPaqueteFiscal and
        /// UltimaRespuesta call; abrir_puerto treats a negative value as a port that is not open.
        /// </summary>
        int lhandler;
        /// <summary>
        /// Field separator placed between every part of a command, and also the character
        /// armaCadena splits replies on.
        /// </summary>
        char lcar;
        char lcar2;

        [System.Runtime.InteropServices.DllImport("winfis32.dll")]
        public static extern int OpenComFiscal(int port, int modo);

        [System.Runtime.InteropServices.DllImport("winfis32.dll")]
        public static extern int MandaPaqueteFiscal(int nhandler, string comando);

        [System.Runtime.InteropServices.DllImport("winfis32.dll")]
        public static extern int CloseComFiscal(int nhandler);

        [System.Runtime.InteropServices.DllImport("winfis32.dll")]
        public static extern int SetModoMivolix();

        [System.Runtime.InteropServices.DllImport("winfis32.dll")]
        public static extern int UltimaRespuesta(int nhandler, byte[] comando);

        /// <summary>
        /// Opens serial port 1 in mode 0; the handle is stored even if it is negative, and
        /// abrir_puerto reopens it later.
        /// </summary>
        public Hassar()
        {
            lcar = '\x1c';
            lcar2 = '\x7f';

            // SetModoMivolix runs before the port is opened.
            int x = SetModoMivolix();
            lhandler = OpenComFiscal(1, 0);
        }
        /// <summary>
        /// Convert.ToInt16 throws a FormatException when the text left after removing "COM" is not
        /// a number, so the object is never built for a name like "USB".
        /// </summary>
        public Hassar(string puerto)
        {
            lcar = '\x1c';
            lcar2 = '\x7f';

            int x = SetModoMivolix();
            // The port number is what follows "COM" in puerto, so "COM3" opens port 3 and "COM12"
            // port 12.
            lhandler = OpenComFiscal(Convert.ToInt16(puerto.Replace("COM", "")), 0);
        }

        /// <summary>
        /// Sends the "@" header command with customer name, tax id and invoice number, after
        /// opening the port and the cash drawer; returns true only when the printer answers 0.
        /// </summary>
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit)
        {
            String sComando = "";
            int respuesta = 0;
            abrir_puerto();
            AbrirGaveta();

            // Name is cut to 42 characters and tax id to 18 before any XML override, so values
            // taken from the XML below are sent at full length.
            if (cliente.Length > 42)
                cliente = cliente.Substring(0, 42);

            if (rif.Length > 18)
                rif = rif.Substring(0, 18);

            // When direccion holds a custom XML block, the first three "linea" elements under I600
            // replace name, tax id and invoice number in that order; further elements are ignored,
            // and fewer leave the remaining parameters unchanged. XDocument.Parse throws on
            // malformed XML.
            if (direccion.ToLower().Contains("<custom>".ToLower()))
            {
                XDocument xDoc = XDocument.Parse(direccion);
                int cont = 1;

                var valor = xDoc.Element("custom").Descendants("I600").Descendants("linea");
                foreach (var xElemt in valor)
                {
                    if (cont == 1)
                        cliente = xElemt.Value;
                    else if (cont == 2)
                        rif = xElemt.Value;
                    else if (cont == 3)
                        Nfact_profit = xElemt.Value;

                    cont++;
                }
            }

            sComando = "@" + lcar + cliente + lcar + rif + lcar + Nfact_profit;//Se le suman 4 caracteres
            respuesta = MandaPaqueteFiscal(lhandler, sComando);

            return (respuesta != 0) ? false : true;
        }

        /// <summary>
        /// This overload sends nothing and reports success.
        /// </summary>
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string tipo, string ncf, string exonerado)
        {
            return true;
        }
        public override string Modelo()
        {
            return "Hassar";
        }
        public string Modelo3()
        {
            return "TEST";
        }
        /// <summary>
        /// Z and X reports use the same "9" command and differ only in the second and third fields.
        /// </summary>
        public override bool ReporteZ()
        {
            abrir_puerto();
            int lmensaje;
            string lComando;
            lComando = "9" + lcar + "Z" + lcar + "S";
            lmensaje = MandaPaqueteFiscal(lhandler, lComando);
            return (lmensaje != 0) ? false : true;
        }
        public override bool ReporteX()
        {
            abrir_puerto();
            int lmensaje;
            string lComando;
            lComando = "9" + lcar + "X" + lcar + "N";
            lmensaje = MandaPaqueteFiscal(lhandler, lComando);
            return (lmensaje != 0) ? false : true;
        }
        /// <summary>
        /// Sends one sale item as a "B" command: description, quantity, price and tax rate, each
        /// formatted as fixed-width digits, with the "M" field at the end; returns true only on a
        /// zero answer.
        /// </summary>
        public override bool RenglonesFactura(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, decimal montoDescuento, Dictionary<string, string> ComandoAux)
        {
            int respuesta;

            // The discount is a percentage taken off the unit price, so a price of 100 with
            // descuento 10 is sent as 90.
            precio = precio - (precio * descuento / 100);

            // Descriptions are cut to 20 characters.
            if (descripcion.Length > 20)
                descripcion = descripcion.Substring(0, 20);

            // Quantity is sent as four integer digits followed by three implied decimals,
            // truncated and not rounded: 2.5 gives "0002500" and 1.2345 gives "0001234".
            int valorEntero = (int)decimal.Truncate(cantidad);
            int valorDecimal = (int)decimal.Truncate((cantidad - valorEntero) * 1000);
            decimal iVa;
            string caImpu;
            string scantidad = string.Format("{0:0000}", valorEntero);
            scantidad += string.Format("{0:000}", valorDecimal);

            // Price is nine integer digits, a comma, then the fraction taken to four decimals:
            // 12.5 gives "000000012,5000" and 12.05 gives "000000012,0500", since a fraction below
            // 1000 gets a leading "0".
            valorEntero = (int)decimal.Truncate(precio);
            valorDecimal = (int)decimal.Truncate((precio - valorEntero) * 10000);
            string sPrecion = string.Format("{0:000000000}", valorEntero);
            sPrecion = sPrecion + "," + (valorDecimal < 1000 ? "0" : "") + string.Format("{0:00}", valorDecimal);
            // Convert.ToDecimal parses the rate with the current culture's decimal separator.
            iVa = Convert.ToDecimal(tasa);
            valorEntero = (int)decimal.Truncate(iVa);
            valorDecimal = (int)decimal.Truncate((iVa - valorEntero) * 100);
            // The integer part of the rate and its two-digit fraction give four digits, such as
            // "1600" for 16.
            caImpu = string.Format("{0:00}", valorEntero);
            caImpu += string.Format("{0:00}", valorDecimal);

            caImpu = "B" + lcar + descripcion + lcar + scantidad + lcar + sPrecion + lcar + caImpu + lcar + "M" + lcar; //Facturación en base a código - B
            abrir_puerto();

            respuesta = MandaPaqueteFiscal(lhandler, caImpu);

            return (respuesta != 0) ? false : true;

        }

        /// <summary>
        /// Same as CierreFacturaParcial; both delegate to CierreFacturaParcialInterno with an empty
        /// footer.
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
        /// Sends a global discount as a "D" command only when descuento is above zero; with zero or
        /// a negative value nothing is sent and the method returns true.
        /// </summary>
        public override bool CierreFacturaParcialInterno(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo, string MensajeFooter)
        {
            int respuesta = 0;
            string descuent;

            if (descuento > 0)
            {
                // The printer receives the percentage that remains, rounded to two decimals away
                // from zero: descuento 15 becomes 85.00 and is sent as "085,000", and 12.345
                // becomes 87.655, rounded to 87.66, and is sent as "087,660".
                descuento = Math.Round((100m - descuento), 2, MidpointRounding.AwayFromZero);

                int valorEntero = (int)decimal.Truncate(descuento);
                int valorDecimal = (int)decimal.Truncate((descuento - valorEntero) * 100);
                descuent = string.Format("{0:000}", valorEntero);
                descuent = descuent + "," + string.Format("{0:00}", valorDecimal) + "0";

                descuent = "D" + lcar + "Descuento Global" + lcar + descuent + lcar + "D" + lcar + "0000";
                abrir_puerto();
                respuesta = MandaPaqueteFiscal(lhandler, descuent);
            }

            return (respuesta != 0) ? false : true;
        }

        /// <summary>
        /// Prints a closing block: "E A" starts it, five "A" lines carry dividers, invoice number,
        /// address and phone, and "E E" ends it. Returns 1 on success and 0 otherwise.
        /// </summary>
        public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag,Dictionary<string,decimal> formPago)
        {
            string sComando;

            // The prefix counts toward the 42-character limit, so only 35 characters of the
            // address itself can appear.
            direc = "Direc: " + direc;
            if (direc.Length > 42)
                direc = direc.Substring(0, 42);

            telef = "Telef: " + telef;
            if (telef.Length > 42)
                telef = telef.Substring(0, 42);

            abrir_puerto();

            sComando = "E" + lcar + "A";
            int respuesta = MandaPaqueteFiscal(lhandler, sComando);

            // Any non-zero answer returns 0 at once, so the closing "E E" command is not sent
            // after a failed line.
            sComando = "A" + lcar + "------------------------------------------";
            respuesta = MandaPaqueteFiscal(lhandler, sComando);
            if (respuesta != 0)
                return 0;

            sComando = "A" + lcar + "N.Fact: " + num_fac;
            respuesta = MandaPaqueteFiscal(lhandler, sComando);
            if (respuesta != 0)
                return 0;

            sComando = "A" + lcar + direc;
            respuesta = MandaPaqueteFiscal(lhandler, sComando);
            if (respuesta != 0)
                return 0;

            sComando = "A" + lcar + telef;
            respuesta = MandaPaqueteFiscal(lhandler, sComando);
            if (respuesta != 0)
                return 0;

            sComando = "A" + lcar + "------------------------------------------";
            respuesta = MandaPaqueteFiscal(lhandler, sComando);
            if (respuesta != 0)
                return 0;

            sComando = "E" + lcar + "E";
            respuesta = MandaPaqueteFiscal(lhandler, sComando);

            return (respuesta != 0) ? 0 : 1;
        }

        /// <summary>
        /// Same block as CierreFacturaFinal, but with a "Dev: " line in place of the invoice number
        /// line. Every step is checked, including the opening command, and the method returns a
        /// bool.
        /// </summary>
        public override bool CierreDevolucion(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto)
        {
            string sComando;
            direc = "Direc: " + direc;
            if (direc.Length > 42)
                direc = direc.Substring(0, 42);

            telef = "Telef: " + telef;
            if (telef.Length > 42)
                telef = telef.Substring(0, 42);

            num_fac = "Dev: " + num_fac;
            if (num_fac.Length > 42)
                num_fac = num_fac.Substring(0, 42);

            abrir_puerto();

            sComando = "E" + lcar + "A";
            int respuesta = MandaPaqueteFiscal(lhandler, sComando);
            if (respuesta != 0)
                return false;

            sComando = "A" + lcar + "------------------------------------------";
            respuesta = MandaPaqueteFiscal(lhandler, sComando);
            if (respuesta != 0)
                return false;

            sComando = "A" + lcar + direc;
            respuesta = MandaPaqueteFiscal(lhandler, sComando);
            if (respuesta != 0)
                return false;

            sComando = "A" + lcar + telef;
            respuesta = MandaPaqueteFiscal(lhandler, sComando);
            if (respuesta != 0)
                return false;

            sComando = "A" + lcar + num_fac;
            respuesta = MandaPaqueteFiscal(lhandler, sComando);
            if (respuesta != 0)
                return false;

            sComando = "A" + lcar + "------------------------------------------";
            respuesta = MandaPaqueteFiscal(lhandler, sComando);
            if (respuesta != 0)
                return false;

            sComando = "E" + lcar + "E";
            respuesta = MandaPaqueteFiscal(lhandler, sComando);

            return (respuesta != 0) ? false : true;

        }
        /// <summary>
        /// Sends a return header: the same fields as EncabezadoFactura plus serial and original
        /// invoice date and time, with a closing "D" field. The drawer is not opened here.
        /// </summary>
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol)
        {
            String sComando = "";
            int respuesta = 0;
            abrir_puerto();

            if (cliente.Length > 42)
                cliente = cliente.Substring(0, 42);

            if (rif.Length > 18)
                rif = rif.Substring(0, 18);

            if (direccion.ToLower().Contains("<custom>".ToLower()))
            {
                XDocument xDoc = XDocument.Parse(direccion);
                int cont = 1;

                var valor = xDoc.Element("custom").Descendants("I600").Descendants("linea");
                foreach (var xElemt in valor)
                {
                    if (cont == 1)
                        cliente = xElemt.Value;
                    else if (cont == 2)
                        rif = xElemt.Value;
                    else if (cont == 3)
                        Nfact_profit = xElemt.Value;

                    cont++;
                }
            }

            // fechafact must hold at least 15 characters: its first ten go in one field and the
            // next five in another, and a shorter string makes Substring throw
            // ArgumentOutOfRangeException.
            sComando = "@" + lcar + cliente + lcar + rif + lcar + Nfact_profit + lcar + serial +
                      lcar + fechafact.Substring(0, 10) + lcar + fechafact.Substring(10, 5) + lcar + "D";

            respuesta = MandaPaqueteFiscal(lhandler, sComando);

            return (respuesta != 0) ? false : true;
        }

        /// <summary>
        /// This overload sends nothing and reports success.
        /// </summary>
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol, string tipo, string ncf, string ncf_afec, string exonerado, string Nfac_afec)
        {
            return true;
        }

        /// <summary>
        /// Sends a returned item as a "B" command ending in "M", like RenglonesFactura, but with
        /// different number layouts.
        /// </summary>
        public override bool RenglonesDevolucion(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, Dictionary<string, string> ComandoAux)
        {
            int respuesta;

            precio = precio - (precio * descuento / 100);

            if (descripcion.Length > 20)
                descripcion = descripcion.Substring(0, 20);

            // Quantity keeps two decimals and adds a literal "0" as the third, so 1.257 is sent as
            // "0001250" and not "0001257".
            int valorEntero = (int)decimal.Truncate(cantidad);
            int valorDecimal = (int)decimal.Truncate((cantidad - valorEntero) * 100);
            decimal iVa;
            string caImpu;
            string scantidad = string.Format("{0:0000}", valorEntero);
            scantidad += string.Format("{0:00}", valorDecimal);
            scantidad += string.Format("{0:0}", 0);

            // Price here is seven integer digits and two decimals with no comma: 12.5 gives
            // "000001250".
            valorEntero = (int)decimal.Truncate(precio);
            valorDecimal = (int)decimal.Truncate((precio - valorEntero) * 100);
            string sPrecion = string.Format("{0:0000000}", valorEntero);
            sPrecion += string.Format("{0:00}", valorDecimal);

            iVa = Convert.ToDecimal(tasa);
            valorEntero = (int)decimal.Truncate(iVa);
            valorDecimal = (int)decimal.Truncate((iVa - valorEntero) * 100);
            caImpu = string.Format("{0:00}", valorEntero);
            caImpu += string.Format("{0:00}", valorDecimal);

            caImpu = "B" + lcar + descripcion + lcar + scantidad + lcar + sPrecion + lcar + caImpu + lcar + "M" + lcar; //Facturación en base a código - B
            abrir_puerto();

            respuesta = MandaPaqueteFiscal(lhandler, caImpu);

            return (respuesta != 0) ? false : true;
        }
        /// <summary>
        /// Sends an item line that ends in lowercase "m" in place of "M". A negative quantity is
        /// made positive first, so -2 and 2 produce the same command.
        /// </summary>
        public override bool DevuelveRenglon(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento)
        {
            int respuesta;

            if (cantidad < 0)
                cantidad = cantidad * (-1);

            precio = precio - (precio * descuento / 100);

            if (descripcion.Length > 20)
                descripcion = descripcion.Substring(0, 20);

            int valorEntero = (int)decimal.Truncate(cantidad);
            // Quantity carries three implied decimals, as in RenglonesFactura. Example: 1.5 gives
            // "0001500".
            int valorDecimal = (int)decimal.Truncate((cantidad - valorEntero) * 1000);
            decimal iVa;
            string caImpu;
            string scantidad = string.Format("{0:0000}", valorEntero);
            scantidad += string.Format("{0:000}", valorDecimal);

            // Price uses the seven-plus-two layout of RenglonesDevolucion, not the comma layout of
            // RenglonesFactura.
            valorEntero = (int)decimal.Truncate(precio);
            valorDecimal = (int)decimal.Truncate((precio - valorEntero) * 100);
            string sPrecion = string.Format("{0:0000000}", valorEntero);
            sPrecion += string.Format("{0:00}", valorDecimal);

            iVa = Convert.ToDecimal(tasa);
            valorEntero = (int)decimal.Truncate(iVa);
            valorDecimal = (int)decimal.Truncate((iVa - valorEntero) * 100);
            caImpu = string.Format("{0:00}", valorEntero);
            caImpu += string.Format("{0:00}", valorDecimal);

            caImpu = "B" + lcar + descripcion + lcar + scantidad + lcar + sPrecion + lcar + caImpu + lcar + "m" + lcar; //Facturación en base a código - B
            abrir_puerto();

            respuesta = MandaPaqueteFiscal(lhandler, caImpu);

            return (respuesta != 0) ? false : true;
        }

        /// <summary>
        /// Sends a "D" command with a zero amount and "C" in the field where the discount commands
        /// put "D". It does not call abrir_puerto, so it relies on the handle already being open.
        /// </summary>
        public override bool AnularFactura()
        {
            int respuesta;
            string caImpu;

            caImpu = "D" + lcar + "Comprobante cancelado" + lcar + "0,000" + lcar + "C" + lcar + "0000";

            respuesta = MandaPaqueteFiscal(lhandler, caImpu);

            return (respuesta != 0) ? false : true;
        }

        /// <summary>
        /// Capability flags read by callers: no per-line discount, global discount allowed, partial
        /// returns allowed.
        /// </summary>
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

        /// <summary>
        /// Non-fiscal documents need three steps in order: "H" opens the document, "I" lines print
        /// text, and "J" closes it.
        /// </summary>
        public override bool AbreDocumentoNOFiscal()
        {
            string sComando;
            int respNOImp;

            sComando = "H";
            respNOImp = MandaPaqueteFiscal(lhandler, sComando);


            return (respNOImp != 0) ? false : true;
        }

        /// <summary>
        /// Splits the text into 42-character pieces and sends each as an "I" line. A 100-character
        /// line goes out as 42, 42 and 16 characters. Only the last piece's answer decides the
        /// result, and an empty line sends nothing and returns false because respNOImp starts at 1.
        /// </summary>
        public override bool RenglonDocumentoNOFiscal(string linea)
        {
            int respNOImp = 0, corte=0;
            string sComando,sLinea;
            int auxlineatexto = 42;

            respNOImp = 1;

            for (int j = 0; j < linea.Length; j++)
            {
                if (j % auxlineatexto == 0)
                {
                    sLinea = string.Empty;
                    sLinea = linea.Substring(corte, (linea.Length - j) >= auxlineatexto ? auxlineatexto : linea.Length - j);
                    sComando = "I" + lcar + sLinea;
                    respNOImp = MandaPaqueteFiscal(lhandler, sComando);
                    corte=j+auxlineatexto;
                }
            }


            return (respNOImp != 0) ? false : true;
        }

        /// <summary>
        /// The linea parameter is not sent; only "J" goes to the printer.
        /// </summary>
        public override bool CierreDocumentoNOFiscal(string linea)
        {
            int respNOImp;
            string sComando;
            sComando = "J";
            respNOImp = MandaPaqueteFiscal(lhandler, sComando);

            return (respNOImp != 0) ? false : true;
        }

        /// <summary>
        /// UltimoZ and UltimaFactura send the same "8 N" command and read different fields of the
        /// reply: index 11 here and index 9 there. The result of the send is not checked before the
        /// reply is read.
        /// </summary>
        public override string UltimoZ()
        {
            string sComando;
            byte[] buffer = new byte[512];
            int aux;

            sComando = "8" + lcar + "N";

            aux = MandaPaqueteFiscal(lhandler, sComando);

            aux = UltimaRespuesta(lhandler, buffer);

            return armaCadena(buffer, 11);
        }

        public override string UltimaFactura()
        {
            string sComando;
            byte[] buffer = new byte[512];
            int aux;
            sComando = "8" + lcar + "N";
            aux = MandaPaqueteFiscal(lhandler, sComando);
            aux = UltimaRespuesta(lhandler, buffer);

            return armaCadena(buffer, 9);
        }

        /// <summary>
        /// Uses the same "*" command that ProbarConexion sends and returns field 6 of the reply.
        /// </summary>
        public override string UltimaNC()
        {
            string sComando;

            byte[] buffer = new byte[512];
            int aux;
            sComando = "*";
            aux = MandaPaqueteFiscal(lhandler, sComando);
            aux = UltimaRespuesta(lhandler, buffer);

            return armaCadena(buffer, 6);
        }

        /// <summary>
        /// Returns field 5 of the reply to the "s" command, or the armaCadena error text when the
        /// reply has fewer fields.
        /// </summary>
        public override string SerialImpre()
        {
            string sComando;
            byte[] buffer = new byte[512];
            int aux;
            sComando = "s";
            aux = MandaPaqueteFiscal(lhandler, sComando);
            aux = UltimaRespuesta(lhandler, buffer);

            return armaCadena(buffer, 5);
        }

        /// <summary>
        /// Sends "*" and judges only the UltimaRespuesta result: any value of zero or above counts
        /// as connected. An ObjectDisposedException is turned into false, and any other exception
        /// still propagates.
        /// </summary>
        public override bool ProbarConexion()
        {
            try
            {
                string sComando;

                byte[] buffer = new byte[512];
                int aux;
                sComando = "*";
                aux = MandaPaqueteFiscal(lhandler, sComando);
                aux = UltimaRespuesta(lhandler, buffer);

                return (aux < 0) ? false : true;
            }
            catch (ObjectDisposedException)
            {
                return false;
            }
        }

        public override bool PermiteRecargoGlobal()
        {
            return false;
        }

        /// <summary>
        /// Sends "{" and, unlike most methods here, treats every non-negative answer as success,
        /// not only zero.
        /// </summary>
        public override bool AbrirGaveta()
        {
            int aux;
            string sComando;

            sComando = "{";

            aux = MandaPaqueteFiscal(lhandler, sComando);

            return (aux < 0) ? false : true;
        }

        /// <summary>
        /// Cuts the text to longMaxComentario characters, then sends it in "A" lines of up to 42
        /// characters, so at most three lines go out. An empty string sends nothing and returns
        /// true, and only the last line's answer is returned.
        /// </summary>
        public override bool RenglonesComentario(string linea)
        {
            int aux = 0;
            int corte = 0;
            int auxlineatexto = 42;

            if (linea.Length > longMaxComentario)
                linea = linea.Substring(0, longMaxComentario);

            string sLinea;

            for (int i = 0; i < linea.Length; i++)
            {
               
                if (i % auxlineatexto == 0)
                {
                    sLinea = string.Empty;
                    sLinea = linea.Substring(corte, (linea.Length - i) >= auxlineatexto ? auxlineatexto : linea.Length - i);
                    sLinea = "A" + lcar + sLinea;

                    aux = MandaPaqueteFiscal(lhandler, sLinea);
                    corte = i + auxlineatexto;
                }
            }

            return (aux != 0) ? false : true;
        }



        public override bool ManejaComentario()
        {
            return false;
        }

        /// <summary>
        /// Opens a block with "E A" and prints the final comment lines, but sends no closing "E E";
        /// the answer to the opening command is not checked. Any later non-zero answer stops the
        /// method silently, since it returns void.
        /// </summary>
        public override void imprimeComentarioFinal(string comentario, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string items)
        {
            string sComando;
            int respuesta;

            sComando = "E" + lcar + "A";
            respuesta = MandaPaqueteFiscal(lhandler, sComando);

            // With a custom XML block, every "linea" element under P600 becomes one "A" line and
            // the other parameters are not printed.
            if (comentario.ToLower().Contains("<custom>"))
            {
                XDocument xDoc = XDocument.Parse(comentario);

                var valor = xDoc.Element("custom").Descendants("P600").Descendants("linea");

                foreach (var xElemt in valor)
                {
                    sComando = "A" + lcar + xElemt.Value;
                    respuesta = MandaPaqueteFiscal(lhandler, sComando);
                    if (respuesta != 0)
                        return ;
                }
            }
            else
            {
                // Without XML, seller, shift, till, branch, cashier and item count are printed in
                // that order, each only when it is non-empty; num_fac is never printed.
                if (!string.IsNullOrEmpty(vendedor))
                {
                    sComando = "A" + lcar + vendedor;
                    respuesta = MandaPaqueteFiscal(lhandler, sComando);
                    if (respuesta != 0)
                        return ;
                }
                if (!string.IsNullOrEmpty(turno))
                {
                    sComando = "A" + lcar + turno;
                    respuesta = MandaPaqueteFiscal(lhandler, sComando);
                    if (respuesta != 0)
                        return ;
                }
                if (!string.IsNullOrEmpty(caja))
                {
                    sComando = "A" + lcar + caja;
                    respuesta = MandaPaqueteFiscal(lhandler, sComando);
                    if (respuesta != 0)
                        return ;
                }
                if (!string.IsNullOrEmpty(sucursal))
                {
                    sComando = "A" + lcar + sucursal;
                    respuesta = MandaPaqueteFiscal(lhandler, sComando);
                    if (respuesta != 0)
                        return ;
                }
                if (!string.IsNullOrEmpty(cajero))
                {
                    sComando = "A" + lcar + cajero;
                    respuesta = MandaPaqueteFiscal(lhandler, sComando);
                    if (respuesta != 0)
                        return ;
                }
                if (!string.IsNullOrEmpty(items))
                {
                    sComando = "A" + lcar + items;
                    respuesta = MandaPaqueteFiscal(lhandler, sComando);
                    if (respuesta != 0)
                        return ;
                }

                // The comment is printed as a first line of up to 40 characters, plus a second "A"
                // line built from the text after character 40 when the comment is longer.
                if (!string.IsNullOrEmpty(comentario))
                {
                    sComando = "A" + lcar + (comentario.Length > 40 ? comentario.Substring(0, 40) : comentario);
                    respuesta = MandaPaqueteFiscal(lhandler, sComando);
                    if (respuesta != 0)
                        return ;

                    if (comentario.Length > 40)
                    {
                        sComando = "A" + lcar + comentario.Substring(40, comentario.Length - 41);
                        respuesta = MandaPaqueteFiscal(lhandler, sComando);
                        if (respuesta != 0)
                            return;
                    }
                }
            }
        }

        public override bool ManejaComentarioFinal()
        {
            return true;
        }

        /// <summary>
        /// Same discount command as CierreFacturaParcialInterno but without rounding, so the
        /// fraction is truncated: descuento 12.345 leaves 87.655, which is sent as "087,650" where
        /// the sale path sends "087,660".
        /// </summary>
        public override bool CierreDevolucionParcial(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo)
        {
            string descuent;
            int respuesta = 0;
           
            if (descuento > 0)
            {
                descuento = 100m - descuento;

                int valorEntero = (int)decimal.Truncate(descuento);
                int valorDecimal = (int)decimal.Truncate((descuento - valorEntero) * 100);
                descuent = string.Format("{0:000}", valorEntero);
                descuent = descuent + "," + string.Format("{0:00}", valorDecimal) + "0";

                descuent = "D" + lcar + "Descuento Global" + lcar + descuent + lcar + "D" + lcar + "0000";
                abrir_puerto();
                respuesta = MandaPaqueteFiscal(lhandler, descuent);
            }

            return (respuesta != 0) ? false : true;


        }
        /// <summary>
        /// When the handle is negative, opens port 9 in mode 0, whatever port the constructor used,
        /// and stores the new handle. Returns true in every case, even if the reopen fails.
        /// </summary>
        public bool abrir_puerto()
        {
            int pto = 0;
            if (lhandler < 0)
            {
                pto = OpenComFiscal(9, 0);
                lhandler = pto;
            }
            return true;
        }
        /// <summary>
        /// Builds a string from the reply bytes up to the first zero byte, one char per byte,
        /// splits it on lcar and returns the field at posicion. For the reply "A", FS, "B", FS,
        /// "C", posicion 2 gives "C" and posicion 3 gives the fixed error text.
        /// </summary>
        private string armaCadena(byte[] cadena, int posicion)
        {
            string sCadena;
            sCadena = string.Empty;
            foreach (byte a in cadena)
            {
                if (Convert.ToChar(a) == 0)
                {
                    break;
                }

                sCadena += Convert.ToChar(a);
            }

            string[] caPru = sCadena.Split(lcar);

            return caPru.Count() <= posicion ? "Error al ejecutar el comando" : caPru[posicion];
        }

        public override short TipoComentarioRenglon()
        {
            return 3;
        }

        /// <summary>
        /// These reprint calls send nothing and report success, while the ReimprimeFactura and
        /// ReimprimeNotaDeCredito flags below tell callers that reprinting is not supported.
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
            return false;
        }
        public override bool Permite100x100DescRenglon()
        {
            return false;
        }

        /// <summary>
        /// Three decimals match the quantity layout sent by RenglonesFactura and DevuelveRenglon.
        /// </summary>
        public override int DecimalesCantidad()
        {
            return 3;
        }

        /// <summary>
        /// No running total is read from the printer; callers always get an empty string.
        /// </summary>
        public override string TotalFactEnCurso()
        {
            return "";
        }

        /// <summary>
        /// The members from here on throw NotSupportedException, so callers must not use them with
        /// this printer.
        /// </summary>
        public override bool ErrorEstatus()
        {
            throw new NotSupportedException();
        }

        public override bool LimpiaBuffer()
        {
            throw new NotSupportedException();
        }

        public override string[] MensajeError()
        {
            throw new NotSupportedException();
        }

        public override string Modelo2()
        {
            throw new NotSupportedException();
        }

        public override string ModoImpre()
        {
            throw new NotSupportedException();
        }
    }
}
