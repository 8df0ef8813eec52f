/*
 * Drives a fiscal printer through the native pnpdll.dll exports, implementing the Impresora base
 * class so callers can print invoices, returns, non-fiscal documents and reports. Creating the
 * object closes and reopens the printer port. An invoice then goes through EncabezadoFactura,
 * RenglonesFactura, CierreFacturaParcial and CierreFacturaFinal, and a return follows the same
 * path through the Devolucion methods. Native replies are strings, and many methods compare them
 * with STATUS_OK, while several discard them and return a fixed value. DevuelveRenglon and
 * RenglonesComentario go through the shared Mi_enlace object instead, and the status queries poll
 * until the printer stops answering "TO" and then cut fields from the PFultimo reply at fixed
 * positions.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using System.Globalization;
using System.Xml.Linq;

namespace Impresora
{
    public class MivolixPF220 : Impresora
    {
        /// <summary>
        /// Static, so every MivolixPF220 instance shares this one link object; only DevuelveRenglon
        /// and RenglonesComentario call through it.
        /// </summary>
        public static ImpresoraFiscalSS.Class1 Mi_enlace = new ImpresoraFiscalSS.Class1();
        /// <summary>
        /// Holds the latest native reply, or the text built by devolverTasa; each call that stores
        /// into it overwrites the previous value.
        /// </summary>
        public string lcadena;
        /// <summary>
        /// Set by the constructors from the result of opening the port and not read again anywhere
        /// in this class.
        /// </summary>
        public bool port_status;
        /// <summary>
        /// The reply text that the methods below treat as success from a native command.
        /// </summary>
        private static readonly string STATUS_OK = "OK";
        /// <summary>
        /// Every import below returns the printer's reply as a string, which callers compare with
        /// STATUS_OK or store in lcadena.
        /// </summary>
        [DllImport("pnpdll.dll")]
        public static extern string PFAbreNF();

        [DllImport("pnpdll.dll")]
        public static extern string PFabrefiscal(string Razon, string RIF);

        [DllImport("pnpdll.dll")]
        public static extern string PFtotal();

        [DllImport("pnpdll.dll")]
        public static extern string PFrepz();

        [DllImport("pnpdll.dll")]
        public static extern string PFrepx();

        [DllImport("pnpdll.dll")]
        public static extern string PFrenglon(string Descripcion, string cantidad, string monto, string iva);

        [DllImport("pnpdll.dll")]
        public static extern string PFabrepuerto(string numero);

        [DllImport("pnpdll.dll")]
        public static extern string PFcierrapuerto();

        [DllImport("pnpdll.dll")]
        public static extern string PFDisplay950(string edlinea);

        [DllImport("pnpdll.dll")]
        public static extern string PFLineaNF(string edlinea);

        [DllImport("pnpdll.dll")]
        public static extern string PFCierraNF();

        [DllImport("pnpdll.dll")]
        public static extern string PFDescuento(string edbarra, string monto);

        [DllImport("pnpdll.dll")]
        public static extern string PFCortar();

        [DllImport("pnpdll.dll")]
        public static extern string PFTfiscal(string edlinea);

        [DllImport("pnpdll.dll")]
        public static extern string PFparcial();

        [DllImport("pnpdll.dll")]
        public static extern string PFSerial();

        [DllImport("pnpdll.dll")]
        public static extern string PFtoteconomico();

        [DllImport("pnpdll.dll")]
        public static extern string PFCancelaDoc(string edlinea, string monto);

        [DllImport("pnpdll.dll")]
        public static extern string PFGaveta();

        [DllImport("pnpdll.dll")]
        public static extern string PFDevolucion(string razon, string rif, string comp, string maqui, string fecha, string hora);

        [DllImport("pnpdll.dll")]
        public static extern string PFSlipON();

        [DllImport("pnpdll.dll")]
        public static extern string PFSLIPOFF();

        [DllImport("pnpdll.dll")]
        public static extern string PFestatus(string edlinea);

        [DllImport("pnpdll.dll")]
        public static extern string PFreset();

        [DllImport("pnpdll.dll")]
        public static extern string PFendoso(string campo1, string campo2, string campo3, string tipoendoso);

        [DllImport("pnpdll.dll")]
        public static extern string PFvalida675(string campo1, string campo2, string campo3, string campo4);

        [DllImport("pnpdll.dll")]
        public static extern string PFCheque2(string mon, string ben, string fec, string c1, string c2, string c3, string c4, string campo1, string campo2);

        [DllImport("pnpdll.dll")]
        public static extern string PFcambiofecha(string edfecha, string edhora);

        [DllImport("pnpdll.dll")]
        public static extern string PFcambiatasa(string t1, string t2, string t3);

        [DllImport("pnpdll.dll")]
        public static extern string PFBarra(string edbarra);

        [DllImport("pnpdll.dll")]
        public static extern string PFVoltea();

        [DllImport("pnpdll.dll")]
        public static extern string PFLeereloj();

        [DllImport("pnpdll.dll")]
        public static extern string PFrepMemNF(string desf, string hasf, string modmem);

        [DllImport("pnpdll.dll")]
        public static extern string PFRepMemoriaNumero(string desn, string hasn, string modmem);

        [DllImport("pnpdll.dll")]
        public static extern string PFCambtipoContrib(string tip);

        [DllImport("pnpdll.dll")]
        public static extern string PFultimo();

        [DllImport("pnpdll.dll")]
        public static extern string PFTipoImp();

        [DllImport("pnpdll.dll")]
        public static extern string PFPago(string descripcion, string monto);

        /// <summary>
        /// The port is closed first so that a port left open earlier does not block the open.
        /// port_status ends up holding only the result of opening port "1".
        /// </summary>
        public MivolixPF220()
        {
            port_status = false;
            port_status = (PFcierrapuerto() == STATUS_OK);
            port_status = (PFabrepuerto("1") == STATUS_OK);
        }
        /// <summary>
        /// Only the fourth character of puerto is sent as the port number, so "COM3" opens port
        /// "3"; a string shorter than four characters throws ArgumentOutOfRangeException.
        /// </summary>
        public MivolixPF220(string puerto)
        {
            port_status = false;
            port_status = (PFcierrapuerto() == STATUS_OK);
            port_status = (PFabrepuerto(puerto.Substring(3, 1)) == STATUS_OK);
        }
        public override string Modelo()
        {
            return "Pnp PF220";
        }
        #region Impresora
        #region Metodos
        /// <summary>
        /// Turns a tax rate into the four-digit code sent with each item: "8" parses to 8 and
        /// becomes "08" + "00" = "0800". Text that does not parse under the current culture gives
        /// "0000". The result is also left in lcadena.
        /// </summary>
        public string devolverTasa(string tasa)
        {
            decimal valorTasa;
            if (decimal.TryParse(tasa, out valorTasa))
            {
                lcadena = valorTasa.ToString("00") + "00";
            }
            else lcadena = "0000";
            return lcadena;
        }
        /// <summary>
        /// Formats a number with a fixed count of decimals and always a "." separator, whatever the
        /// current culture uses. The value is first rounded half away from zero: 1.2345 with 3
        /// decimals gives 1.235 and then "1.235", and 2 with 3 decimals gives "2.000". Because the
        /// integer part uses "#", values below one lose their leading zero, so 0.5 with 2 decimals
        /// gives ".50".
        /// </summary>
        public static string devolverCatidadEnString(decimal valor, int decimales)
        {
            // The culture is copied from the current one's LCID so only the decimal separator
            // changes.
            CultureInfo FractionInfo = new CultureInfo(CultureInfo.CurrentCulture.LCID);
            FractionInfo.NumberFormat.NumberDecimalSeparator = ".";
            string CantidadEnLetra = string.Concat("{0:#.", new string('0', decimales), "}");
            CantidadEnLetra = string.Format(FractionInfo, CantidadEnLetra,
                                            Math.Round(valor, decimales, MidpointRounding.AwayFromZero));
            return CantidadEnLetra;
        }
        /// <summary>
        /// Encodes the complement of a discount percentage as its integer part followed by six
        /// fixed decimal digits. A 10 discount gives 90 and then "90" + "000000" = "90000000". A
        /// 12.5 discount gives 87.5, split into 87 and 500000, so "87500000".
        /// </summary>
        public string devolverDescuentoString(decimal valor)
        {
            int parteEntera = 0;
            int parteDecimal = 0;
            valor = 100 - valor;
            // Rounding to six places first keeps the multiply by 1000000 inside int range before
            // truncation.
            valor = Math.Round(valor, 6);
            parteEntera = (int)Decimal.Truncate(valor);
            parteDecimal = (int)Decimal.Truncate((valor - parteEntera) * 1000000);
            string numeroTruncateado = parteEntera.ToString();
            numeroTruncateado += string.Format("{0:000000}", parteDecimal);
            return numeroTruncateado;
        }
        /// <summary>
        /// Cuts the client name to 38 characters and the RIF to 12, then opens the fiscal invoice.
        /// The result is true only when the printer answers "OK".
        /// </summary>
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit)
        {
            if (cliente.Length > 38)
                cliente = cliente.Substring(0, 38);
            if (rif.Length > 12)
                rif = rif.Substring(0, 12);

            // When direccion holds a <custom> block, the whole string is parsed as XML and must
            // have a root named custom, or the parse or the lookup throws. The first linea under
            // I500 replaces the client name and the second replaces the RIF. Any further lines are
            // skipped, and the values taken from the XML are sent without the 38- and 12-character
            // cuts.
            if (direccion.ToLower().Contains("<custom>".ToLower()))
            {
                XDocument xdoc = XDocument.Parse(direccion);
                int var_aux = 1;
                var lines = xdoc.Element("custom").Descendants("I500").Descendants("linea");
                foreach (var line in lines)
                {
                    if (var_aux == 1) cliente = line.Value;
                    else if (var_aux == 2)
                        rif = line.Value;
                    var_aux++;
                }
            }
            return (PFabrefiscal(cliente, rif) == STATUS_OK);
        }
        /// <summary>
        /// This overload sends nothing to the printer and reports success.
        /// </summary>
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit,
                                                string tipo, string ncf, string exonerado)
        {
            return true;
        }
        /// <summary>
        /// Opens a return document that refers to the original invoice: Nfact_profit goes as the
        /// invoice number, serial as the machine serial, and a date and time are cut from
        /// fechafact. The client and RIF get the same length limits and &lt;custom&gt; override as
        /// EncabezadoFactura.
        /// </summary>
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit,
            string fechafact, string serial, string Ndevol)
        {
            if (cliente.Length > 38)
                cliente = cliente.Substring(0, 38);
            if (rif.Length > 12)
                rif = rif.Substring(0, 12);
            // Keeps the first six characters and the two at positions 8 and 9, so "15/03/2024"
            // becomes "15/03/24"; fechafact must have at least ten characters or this throws.
            string Fecha = fechafact.Substring(0, 6) + fechafact.Substring(8, 2);
            string hora = string.Empty;
            // hand is the length of the trimmed text after the first ten characters. With
            // "15/03/2024 1030", hand is 5, so the time is Substring(10, 5) = " 1030", trimmed
            // later to "1030". When hand is above 5, five fewer characters than that tail are
            // taken.
            int hand = fechafact.TrimEnd().Length - 10;
            if (hand > 5)
                hora = fechafact.Substring(10, fechafact.TrimEnd().Length - 15);
            else
                hora = fechafact.Substring(10, fechafact.TrimEnd().Length - 10);
            if (direccion.ToLower().Contains("<custom>".ToLower()))
            {
                XDocument xdoc = XDocument.Parse(direccion);
                int var_aux = 1;
                var lines = xdoc.Element("custom").Descendants("I500").Descendants("linea");
                foreach (var line in lines)
                {
                    if (var_aux == 1) cliente = line.Value;
                    else if (var_aux == 2)
                        rif = line.Value;
                    var_aux++;
                }
            }
            return (PFDevolucion(cliente.Trim(), rif.Trim(), Nfact_profit.Trim(),
                serial.Trim(), Fecha.Trim(), hora.Trim()) == STATUS_OK);
        }

        /// <summary>
        /// This overload sends nothing to the printer and reports success.
        /// </summary>
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit,
                                                string fechafact, string serial, string Ndevol, string tipo, string ncf,
                                                string ncf_afec, string exonerado, string Nfac_afec)
        {
            return true;
        }
        public override bool ReporteZ()
        {
            return (PFrepz() == STATUS_OK);
        }
        public override bool ReporteX()
        {
            return (PFrepx() == STATUS_OK);
        }
        /// <summary>
        /// Prints one item line with the description cut to 80 characters, the quantity with three
        /// decimals, and the price rounded to two. For example, 2 units at 10.456 go as "2.000" and
        /// "10.46". A nonzero descuento adds a second line, "Descuento", with quantity "-1.000" and
        /// montoDescuento as its amount at the same tax code. The native replies only land in
        /// lcadena, so the method returns true whatever the printer answered.
        /// </summary>
        public override bool RenglonesFactura(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo,
                                                decimal descuento, decimal montoDescuento, Dictionary<string, string> ComandoAux)
        {
            lcadena = string.Empty;
            if (!(descripcion.Length > 80))
                lcadena = PFrenglon(descripcion, devolverCatidadEnString(cantidad, 3),
                    devolverCatidadEnString(Decimal.Round(precio, 2), 2), devolverTasa(tasa));
            else
                lcadena = PFrenglon(descripcion.Substring(0, 80), devolverCatidadEnString(cantidad, 3),
                    devolverCatidadEnString(Decimal.Round(precio, 2), 2), devolverTasa(tasa));
            if (descuento != 0)
                lcadena = PFrenglon("Descuento", "-" + devolverCatidadEnString(1, 3),
                    devolverCatidadEnString(Decimal.Round(montoDescuento, 2), 2), devolverTasa(tasa));
            return true;
        }
        /// <summary>
        /// Same item and discount lines as RenglonesFactura, except that the discount amount is
        /// computed here as price × quantity × percent / 100. For example, 3 units at 10 with 5
        /// percent gives 1.50, sent as "1.50".
        /// </summary>
        public override bool RenglonesDevolucion(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo,
                                                decimal descuento, Dictionary<string, string> ComandoAux)
        {
            lcadena = string.Empty;
            if (!(descripcion.Length > 80))
                lcadena = PFrenglon(descripcion, devolverCatidadEnString(cantidad, 3),
                    devolverCatidadEnString(Decimal.Round(precio, 2), 2), devolverTasa(tasa));
            else
                lcadena = PFrenglon(descripcion.Substring(0, 80), devolverCatidadEnString(cantidad, 3),
                    devolverCatidadEnString(Decimal.Round(precio, 2), 2), devolverTasa(tasa));
            if (descuento != 0)
                lcadena = PFrenglon("Descuento", "-" + devolverCatidadEnString(1, 3),
                    devolverCatidadEnString(Decimal.Round(precio * cantidad * descuento / 100, 2), 2), devolverTasa(tasa));
            return true;
        }
        /// <summary>
        /// Both public partial closes delegate to CierreFacturaParcialInterno with an empty footer.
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
        /// A nonzero descuento sends a global discount encoded by devolverDescuentoString, and that
        /// reply is not checked. The result depends only on whether the subtotal command answers
        /// "OK".
        /// </summary>
        public override bool CierreFacturaParcialInterno(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo, string MensajeFooter)
        {
            if (descuento != 0)
            {
                string descu = PFDescuento("Descuento Glob.", devolverDescuentoString(descuento));
            }
            return (PFparcial() == STATUS_OK);
        }
        /// <summary>
        /// Prefixes each non-empty field with its label and turns empty or null fields into empty
        /// strings. Then it sends num_fac without a label, the address, the phone and the change as
        /// fiscal text lines in that order, even when a value is empty. PFtotal closes the document
        /// last. The replies go only to lcadena, and the method always returns 1.
        /// </summary>
        public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno,
                        string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<string, decimal> formPago)
        {
            /// Imprime el footer
            vendedor = string.IsNullOrEmpty(vendedor) ? string.Empty : "Vendedor: " + vendedor;
            turno = string.IsNullOrEmpty(turno) ? string.Empty : "Turno: " + turno;
            caja = string.IsNullOrEmpty(caja) ? string.Empty : "Caja: " + caja;
            sucursal = string.IsNullOrEmpty(sucursal) ? string.Empty : "Sucursal: " + sucursal;
            cajero = string.IsNullOrEmpty(cajero) ? string.Empty : "Cajero: " + cajero;
            telef = string.IsNullOrEmpty(telef) ? string.Empty : "Telefono: " + telef;
            direc = string.IsNullOrEmpty(direc) ? string.Empty : "Direcci\u00A2n : " + direc;
            totalItems = string.IsNullOrEmpty(totalItems) ? string.Empty : "Cantidad Items: " + totalItems;
            vuelto = string.IsNullOrEmpty(vuelto) ? string.Empty : "Cambio: " + vuelto;
            lcadena = string.Empty;
            lcadena = PFTfiscal(num_fac);
            lcadena = PFTfiscal(direc);
            lcadena = PFTfiscal(telef);
            lcadena = PFTfiscal(vuelto);
            lcadena = PFtotal();
            return 1;
        }
        /// <summary>
        /// Builds the same labeled fields as CierreFacturaFinal, but sends address, phone and then
        /// num_fac before PFtotal. Unlike the invoice close, the result reflects whether PFtotal
        /// answered "OK".
        /// </summary>
        public override bool CierreDevolucion(int tipo, string telef, string direc, string vendedor, string turno,
                    string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto)
        {
            /// Imprime el footer
            vendedor = string.IsNullOrEmpty(vendedor) ? string.Empty : "Vendedor: " + vendedor;
            turno = string.IsNullOrEmpty(turno) ? string.Empty : "Turno: " + turno;
            caja = string.IsNullOrEmpty(caja) ? string.Empty : "Caja: " + caja;
            sucursal = string.IsNullOrEmpty(sucursal) ? string.Empty : "Sucursal: " + sucursal;
            cajero = string.IsNullOrEmpty(cajero) ? string.Empty : "Cajero: " + cajero;
            telef = string.IsNullOrEmpty(telef) ? string.Empty : "Telefono: " + telef;
            direc = string.IsNullOrEmpty(direc) ? string.Empty : "Direcci\u00A2n : " + direc;
            totalItems = string.IsNullOrEmpty(totalItems) ? string.Empty : "Cantidad Items: " + totalItems;
            vuelto = string.IsNullOrEmpty(vuelto) ? string.Empty : "Cambio: " + vuelto;
            lcadena = string.Empty;

            lcadena = PFTfiscal(direc);
            lcadena = PFTfiscal(telef);
            lcadena = PFTfiscal(num_fac);
            lcadena = PFtotal();
            return (lcadena == STATUS_OK);
        }
        /// <summary>
        /// Goes through Mi_enlace rather than pnpdll.dll. A negative quantity is made positive, the
        /// description is cut to 20 characters, and the price has the percentage discount applied
        /// before it is sent as a double. For example, precio 50 with descuento 10 gives 45. The
        /// method returns true whatever Item_Fiscal replies.
        /// </summary>
        public override bool DevuelveRenglon(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo,
                                                decimal descuento)
        {
            if (cantidad < 0) cantidad *= -1;
            if (descripcion.Length > 20)
                descripcion = descripcion.Substring(0, 20);
            lcadena = string.Empty;
            decimal precioDesc = precio - (precio * descuento / 100);
            lcadena = Mi_enlace.Item_Fiscal("m", descripcion,
                devolverTasa(tasa), (double)cantidad, (double)precioDesc);
            return true;
        }
        /// <summary>
        /// An exception from the cancel call is caught and reported as false, as is any reply
        /// other than "OK".
        /// </summary>
        public override bool AnularFactura()
        {
            try
            {
                // The reply is compared with the literal "OK", the same text as STATUS_OK.
                lcadena = PFCancelaDoc("C", "0");
            }
            catch (Exception)
            {
                return false;
            }
            return lcadena == "OK";
        }
        public void otrometodo()
        {
        }
        #endregion

        #region Capacidades
        /// <summary>
        /// The capability answers below are fixed: no per-line discount, global discount allowed,
        /// and partial returns supported.
        /// </summary>
        public override string Modelo2()
        {
            return string.Empty;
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
        #endregion

        #region NoFiscales
        /// <summary>
        /// A non-fiscal document is used by calling open, then one RenglonDocumentoNOFiscal per
        /// line, then close. Each step reports whether its command answered "OK".
        /// </summary>
        public override bool AbreDocumentoNOFiscal()
        {
            return PFAbreNF() == STATUS_OK;
        }
        public override bool RenglonDocumentoNOFiscal(string linea)
        {
            return PFLineaNF(linea) == STATUS_OK;
        }
        /// <summary>
        /// The close command takes no text, so linea is not sent.
        /// </summary>
        public override bool CierreDocumentoNOFiscal(string linea)
        {
            return PFCierraNF() == STATUS_OK;
        }
        #endregion

        #region Profit
        /// <summary>
        /// Asks for status "N", and while the printer answers "TO" it retries every 20 ms until the
        /// counter passes 10000, about ten seconds. It then reads PFultimo whatever the last status
        /// was. The last Z number is the four characters from index 61. A null, empty or
        /// shorter-than-61 reply gives an empty string.
        /// </summary>
        public override string UltimoZ()
        {
            string respuesta = PFestatus("N");
            for (int tiempo_respuesta = 0; respuesta == "TO" && tiempo_respuesta <= (1000
                * 10); respuesta = PFestatus("N"))
            {
                Thread.Sleep(20);
                tiempo_respuesta += 20;
            }
            respuesta = PFultimo();
            if (!string.IsNullOrEmpty(respuesta) && respuesta.Length >= 61)
                respuesta = respuesta.Substring(61, 4);
            else
                respuesta = string.Empty;
            return respuesta;
        }
        /// <summary>
        /// Uses the same "N" status poll as UltimoZ, then returns the eight characters from index
        /// 43 of the PFultimo reply as the last invoice number. A null, empty or shorter-than-43
        /// reply gives an empty string.
        /// </summary>
        public override string UltimaFactura()
        {
            string respuesta = PFestatus("N");
            for (int tiempo_respuesta = 0; respuesta == "TO" && tiempo_respuesta <= (1000
                * 10); respuesta = PFestatus("N"))
            {
                Thread.Sleep(20);
                tiempo_respuesta += 20;
            }
            respuesta = PFultimo();
            if (!string.IsNullOrEmpty(respuesta) && respuesta.Length >= 43)
                respuesta = respuesta.Substring(43, 8);
            else
                respuesta = string.Empty;
            return respuesta;
        }
        /// <summary>
        /// Polls with status "T" instead of "N", then returns the eight characters from index 33 of
        /// the PFultimo reply as the last credit note number. A null, empty or shorter-than-33
        /// reply gives an empty string.
        /// </summary>
        public override string UltimaNC()
        {
            string respuesta = PFestatus("T");
            for (int tiempo_respuesta = 0; respuesta == "TO" && tiempo_respuesta <= (1000
                * 10); respuesta = PFestatus("T"))
            {
                Thread.Sleep(20);
                tiempo_respuesta += 20;
            }
            respuesta = PFultimo();
            if (!string.IsNullOrEmpty(respuesta) && respuesta.Length >= 33)
                respuesta = respuesta.Substring(33, 8);
            else
                respuesta = string.Empty;
            return respuesta;

        }
        /// <summary>
        /// Retries PFSerial itself while it answers "TO", then takes the ten characters from index
        /// 10 of the PFultimo reply. A null, empty or shorter-than-10 reply gives an empty string.
        /// </summary>
        public override string SerialImpre()
        {
            string respuesta = PFSerial();
            for (int tiempo_respuesta = 0; respuesta == "TO" && tiempo_respuesta <= (1000
                * 10); respuesta = PFSerial())
            {
                Thread.Sleep(20);
                tiempo_respuesta += 20;
            }
            respuesta = PFultimo();
            if (!string.IsNullOrEmpty(respuesta) && respuesta.Length >= 10)
                respuesta = respuesta.Substring(10, 10);
            else
                respuesta = string.Empty;
            return respuesta;
        }
        /// <summary>
        /// A single status "N" request with no retry, so a "TO" reply counts as no connection.
        /// </summary>
        public override bool ProbarConexion()
        {
            return (PFestatus("N") == STATUS_OK);
        }
        public override bool PermiteRecargoGlobal()
        {
            return false;
        }
        public override bool AbrirGaveta()
        {
            return PFGaveta() == STATUS_OK;
        }
        /// <summary>
        /// Cuts the text to 80 characters and sends it through Mi_enlace in pieces of at most 20,
        /// with longitud holding where the next piece starts. A 45-character line goes as 0–19,
        /// 20–39 and 40–44. Each reply is split on commas, and its third field must be "200" or the
        /// method stops and returns false. An empty line sends nothing and returns true.
        /// </summary>
        public override bool RenglonesComentario(string linea)
        {
            int longitud = 0;
            if (linea.Length > 80) linea = linea.Substring(0, 80);
            string retorno;
            string aux;
            char[] caracteres = { ',' };
            for (int i = 0; i < linea.Length; i++)
            {
                if (i % 20 == 0)
                {
                    aux = string.Empty;
                    aux = linea.Substring(longitud, linea.Length - i >= 20 ? 20 : linea.Length - i);
                    retorno = Mi_enlace.Texto_Fiscal(aux);
                    string[] v = retorno.Split(caracteres);
                    if (!v[2].ToString().Equals("200")) return false;
                    longitud = i + 20;
                }
            }
            return true;
        }
        public override bool ManejaComentario()
        {
            return false;
        }
        /// <summary>
        /// With a &lt;custom&gt; block, comentario is parsed as XML and each linea under P500 is
        /// printed in order. Otherwise each non-empty argument is printed as its own fiscal text
        /// line, in parameter order. A null comentario throws on ToLower, and none of the replies
        /// are checked.
        /// </summary>
        public override void imprimeComentarioFinal(string comentario, string vendedor, string turno, string num_fac, string caja,
                                                    string sucursal, string supervisor, string items)
        {
            if (comentario.ToLower().Contains("<custom>"))
            {
                XDocument xdoc = XDocument.Parse(comentario);
                var lines = xdoc.Element("custom").Descendants("P500").Descendants("linea");
                foreach (var line in lines)
                {
                    PFTfiscal(line.Value);
                }
            }
            else
            {
                if (comentario != string.Empty)
                    PFTfiscal(comentario);
                if (vendedor != string.Empty)
                    PFTfiscal(vendedor);
                if (turno != string.Empty)
                    PFTfiscal(turno);
                if (caja != string.Empty)
                    PFTfiscal(caja);
                if (sucursal != string.Empty)
                    PFTfiscal(sucursal);
                if (supervisor != string.Empty)
                    PFTfiscal(supervisor);
                if (items != string.Empty)
                    PFTfiscal(items);
            }
        }
        public override bool ManejaComentarioFinal()
        {
            return true;
        }
        /// <summary>
        /// Mirrors CierreFacturaParcialInterno for returns: the optional global discount reply is
        /// ignored, and the result comes from the subtotal command alone.
        /// </summary>
        public override bool CierreDevolucionParcial(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo)
        {
            if (descuento != 0)
                PFDescuento("Descuento Global", devolverDescuentoString(descuento));
            return (PFparcial() == STATUS_OK);
        }
        public override short TipoComentarioRenglon()
        {
            return 3;
        }
        #endregion
        #region Reimpresion
        /// <summary>
        /// Both reprint methods send nothing and report success, while ReimprimeFactura and
        /// ReimprimeNotaDeCredito below report that reprinting is not offered.
        /// </summary>
        public override bool ReimprimirFactura(string sNumeroFiscal)
        {
            return true;
        }
        public override bool ReimprimirNotaDeCredito(string sNumeroFiscal)
        {
            return true;
        }
        #endregion
        #region capacidades reimpresion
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
        /// Matches the three decimals that RenglonesFactura and RenglonesDevolucion use for
        /// quantities.
        /// </summary>
        public override int DecimalesCantidad()
        {
            return 3;
        }
        #endregion
        /// <summary>
        /// Always returns an empty string; nothing is asked of the printer.
        /// </summary>
        public override string TotalFactEnCurso()
        {
            return "";
        }
        public override bool LimpiaBuffer()
        {
            throw new NotImplementedException();
        }
        public override bool ErrorEstatus()
        {
            throw new NotImplementedException();
        }
        public override string[] MensajeError()
        {
            throw new NotImplementedException();
        }
        public override string ModoImpre()
        {
            throw new NotImplementedException();
        }
        #endregion enumerable
    }
}
