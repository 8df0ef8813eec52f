/*
 * Adapts the Impresora base class to a fiscal printer driven through pnpdll.dll: each override
 * turns a sale, refund, report or query into calls to the imported PF functions, and most results
 * are decided by whether the reply string equals "OK". An invoice runs through EncabezadoFactura,
 * one RenglonesFactura call per item, CierreFacturaParcial for a global discount, then
 * CierreFacturaFinal, which prints footer lines and ends with PFtotal; refunds follow the same
 * order through the Devolucion methods. Number helpers turn decimals into the quantity, price,
 * rate and discount strings the DLL receives. Query methods poll while the printer answers "TO",
 * then cut fields out of the PFultimo reply at fixed offsets or comma positions. The instance
 * field lcadena holds the latest reply and is also written by devolverTasa.
 */
#pragma warning disable 1591

namespace Impresora
{
    #region

    using System;
    using System.Runtime.InteropServices;
    using ImpresoraFiscalSS;
    using System.Xml.Linq;

    #endregion

    // Mivolix PF 300
    public class MivolixPF300_2204 : Impresora
    {
        /// <summary>
        /// Static, so every instance shares this one object; in this class only DevuelveRenglon
        /// calls it.
        /// </summary>
        public static Class1 Mi_enlace = new Class1();
        /// <summary>
        /// Latest DLL reply or formatted rate. devolverTasa returns this field when parsing fails,
        /// so it can hand back an earlier printer reply instead of a rate code.
        /// </summary>
        public string lcadena;
        /// <summary>
        /// Written only by the constructors. Each assignment there replaces the previous one, so it
        /// ends up reflecting only whether the port open returned "OK".
        /// </summary>
        public bool port_status;

        #region Funciones Importadas

        #region Nofiscal

        /// <summary>
        /// Every import below is declared to return a string. Callers treat exactly "OK" as
        /// success, and the query helpers read data from the PFultimo reply rather than from these
        /// return values.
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

        /// <summary>
        /// The port number is passed as text: the parameterless constructor sends "1", and the
        /// other sends whatever follows the first three characters of its argument.
        /// </summary>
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

        /// <summary>
        /// Prints one line of text inside the open fiscal document; footers, comments and payment
        /// lines all go through this call.
        /// </summary>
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
        public static extern string PFDevolucion(
            string razon, string rif, string comp, string maqui, string fecha, string hora);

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
        public static extern string PFCheque2(
            string mon, string ben, string fec, string c1, string c2, string c3, string c4, string campo1,
            string campo2);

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

        /// <summary>
        /// Returns the printer's last answer as one string; UltimoZ, UltimaFactura, UltimaNC,
        /// SerialImpre and validarTasas all parse their results out of this reply.
        /// </summary>
        [DllImport("pnpdll.dll")]
        public static extern string PFultimo();

        /// <summary>
        /// Called by both constructors with "300" before the port is opened.
        /// </summary>
        [DllImport("pnpdll.dll")]
        public static extern string PFTipoImp(string modelo);

        [DllImport("pnpdll.dll")]
        public static extern string PFPago(string descripcion, string monto);

        /// <summary>
        /// Sends a raw command string; the IGTF overloads of CierreFacturaFinal and
        /// CierreDevolucion use it to send "E|B|" plus an amount.
        /// </summary>
        [DllImport("pnpdll.dll")]
        public static extern string PFComando(string comando);

        #endregion

        // No Fiscal
        #endregion

        public MivolixPF300_2204()
        {
            // Close, model select, then open, in that order. Because each line overwrites
            // port_status, a failed close or model select is not visible afterwards when the open
            // succeeds.
            this.port_status = false;
            this.port_status = PFcierrapuerto() == "OK";
            this.port_status = PFTipoImp("300") == "OK";
            this.port_status = PFabrepuerto("1") == "OK";
        }

        public MivolixPF300_2204(string puerto)
        {
            this.port_status = false;
            this.port_status = PFcierrapuerto() == "OK";
            this.port_status = PFTipoImp("300") == "OK";
            // Drops the first three characters and keeps the rest, so "COM3" becomes "3". An
            // argument shorter than three characters throws ArgumentOutOfRangeException, and a
            // null one throws NullReferenceException.
            this.port_status = PFabrepuerto(puerto.Substring(3, puerto.Length - 3)) == "OK";
        }

        #region Metodos Auxiliares

        /// <summary>
        /// Turns a rate such as "8" into "0800" and "16" into "1600": the number is rounded to a
        /// whole value, padded to at least two digits, and followed by "00". Parsing uses the
        /// current culture.
        /// </summary>
        public string devolverTasa(string tasa)
        {
            decimal tasaNumerica;

            if (decimal.TryParse(tasa, out tasaNumerica))
            {
                // replicate("0", 2) yields "00", which forms the last two characters of the code.
                this.lcadena = tasaNumerica.ToString("00") + this.replicate("0", 2);
            }

            return this.lcadena;
        }

        /// <summary>
        /// Doubles the string on each pass, running cantidad - 1 passes, so the length grows as a
        /// power of two: ("0", 2) gives "00" and ("0", 3) gives "0000". A count of 0 or 1 returns
        /// the input unchanged.
        /// </summary>
        private string replicate(string cadena, int cantidad)
        {
            for (int i = 1; i < cantidad; i++)
            {
                cadena += cadena;
            }

            return cadena;
        }

        /// <summary>
        /// Rounds half away from zero to the requested number of decimals and always writes "." as
        /// the separator, whatever the machine culture is. For example, 2.5 with 3 decimals becomes
        /// "2.500" and 10.555 with 2 becomes "10.56".
        /// </summary>
        public static string devolverCatidadEnString(decimal valor, int decimales)
        {
            // Builds a new CultureInfo from the current culture's LCID, so changing its separator
            // below leaves the thread's own culture unchanged.
            System.Globalization.CultureInfo ci = new System.Globalization.CultureInfo(
                System.Globalization.CultureInfo.CurrentCulture.LCID);

            // Set the decimal separator of this CultureInfo to a point.
            ci.NumberFormat.NumberDecimalSeparator = ".";
            // The "#" before the point prints no leading zero, so 0.5 with 2 decimals comes out as
            // ".50" and zero comes out as ".00".
            string formatoDecimal = "{0:#." + new string('0', decimales) + "}";
            formatoDecimal = String.Format(ci, formatoDecimal, Math.Round(valor, decimales, MidpointRounding.AwayFromZero));

            return formatoDecimal;
        }

        /// <summary>
        /// Encodes a discount percentage as the remaining percentage: the integer part followed by
        /// exactly six fraction digits. For example, 10 gives 90 and "90000000", and 12.5 gives
        /// 87.5, with entero 87 and decimales 500000, producing "87500000".
        /// </summary>
        public string devolverDescuentoString(decimal valor)
        {
            int entero = 0;
            int decimales = 0;

            decimal val = (new decimal(100) - valor);

            // Rounding to six places first means the truncation below cannot drop digits hidden
            // past the sixth decimal.
            val = Math.Round(val, 6);

            entero = (int)decimal.Truncate(val);
            // The fraction is scaled by one million to fill the six-digit field; the "000000"
            // format pads small values, so 0.05 is written as "050000".
            decimales = (int)decimal.Truncate((val - entero) * new decimal(1000000));

            string valorEnString = entero.ToString();
            valorEnString += String.Format("{0:000000}", decimales);

            return valorEnString;
        }

        #endregion

        #region Sobreescritura de Metodos

        public override string Modelo()
        {
            return "Pnp PF300";
        }

        // Documentos Fiscales
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit)
        {
            // Truncation to 80 and 12 characters happens before the XML override, so values taken
            // from XML reach the printer at full length. A null cliente or rif throws
            // NullReferenceException.
            if (cliente.Length > 80)
                cliente = cliente.Substring(0, 80);
            if (rif.Length > 12)
                rif = rif.Substring(0, 12);

            // Datos personalizados en XML
            if (direccion.ToLower().Contains("<custom>".ToLower()))
            {
                System.Xml.Linq.XDocument xmlAux = System.Xml.Linq.XDocument.Parse(direccion);
                int contador = 1;
                System.Collections.Generic.IEnumerable<System.Xml.Linq.XElement> elementos = xmlAux.Element("custom").Descendants("I501").Descendants("linea");
                // Only the first two linea elements under I501 are used, in document order: the
                // first replaces cliente and the second replaces rif. Any later ones are read but
                // change nothing.
                foreach (System.Xml.Linq.XElement elemento in elementos)
                {
                    if (contador == 1)
                        cliente = elemento.Value;
                    else if (contador == 2)
                        rif = elemento.Value;

                    contador++;
                }

            }
            // Opens the fiscal invoice with only the name and RIF. The result is true only when
            // the DLL answers "OK".
            return PFabrefiscal(cliente, rif) == "OK";
        }

        // Documentos Fiscales
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, 
            string Nfact_profit, string tipo, string ncf, string exonerado)
        {
            // Returns true without sending anything to the printer.
            return true;
        }

        public override bool EncabezadoDevolucion(
            string cliente,
            string rif,
            string direccion,
            string telefono,
            string Nfact_profit,
            string fechafact,
            string serial,
            string Ndevol)
        {
            if (cliente.Length > 80)
                cliente = cliente.Substring(0, 80);
            if (rif.Length > 12)
                rif = rif.Substring(0, 12);

            // Builds a short date from characters 0 to 5 and characters 8 to 9, so "01/02/2024"
            // becomes "01/02/24". Input shorter than 10 characters throws
            // ArgumentOutOfRangeException.
            string fecha = fechafact.Substring(0, 6) + fechafact.Substring(8, 2);
            string num_fac_afec = string.Empty;
            // Counts the trimmed characters that follow the first ten; this count decides how much
            // of that tail is taken as the affected invoice number.
            int resultado = fechafact.TrimEnd().Length- 10;

            // With more than five trailing characters, the last five are left out:
            // "01/02/2024ABCDEFGH" has 8 trailing characters, so 3 are taken and the result is
            // "ABC". With five or fewer, all of them are kept, so "01/02/2024123" gives "123".
            if (resultado > 5)
                num_fac_afec = fechafact.Substring(10, fechafact.TrimEnd().Length - 15);
            else
                num_fac_afec = fechafact.Substring(10, fechafact.TrimEnd().Length - 10);

            // Datos personalizados en XML
            if (direccion.ToLower().Contains("<custom>".ToLower()))
            {
                System.Xml.Linq.XDocument xmlAux = System.Xml.Linq.XDocument.Parse(direccion);
                int contador = 1;
                System.Collections.Generic.IEnumerable<System.Xml.Linq.XElement> elementos = xmlAux.Element("custom").Descendants("I501").Descendants("linea");
                // Same rule as the invoice header: the first linea under I501 replaces cliente and
                // the second replaces rif, and these replacements are not truncated.
                foreach (System.Xml.Linq.XElement elemento in elementos)
                {
                    if (contador == 1)
                        cliente = elemento.Value;
                    else if (contador == 2)
                        rif = elemento.Value;
                        
                    contador++;
                }
            }

            // Arguments are passed in the order the import declares them: name, RIF, Nfact_profit,
            // serial, short date, and the extracted invoice number in the last position. Every
            // argument is trimmed first.
            return PFDevolucion(cliente.Trim(), rif.Trim(), Nfact_profit.Trim(), serial.Trim(), fecha.Trim(), num_fac_afec.Trim()) == "OK";
        }

        // Documentos Fiscales
        public override bool EncabezadoDevolucion(
            string cliente,
            string rif,
            string direccion,
            string telefono,
            string Nfact_profit,
            string fechafact,
            string serial,
            string Ndevol,
            string tipo,
            string ncf,
            string ncf_afec,
            string exonerado,
            string Nfac_afec)
        {

            // Returns true without sending anything to the printer.
            return true;

        }

        public override bool ReporteZ()
        {
            // Issues the daily closing report; the result is true only when the DLL answers "OK".
            return PFrepz() == "OK";
        }

        public override bool ReporteX()
        {
            return PFrepx() == "OK";
        }

        public override bool RenglonesFactura(
            string tasa,
            decimal cantidad,
            decimal precio,
            string descripcion,
            string codigo,
            decimal descuento,
            decimal montoDescuento,
            System.Collections.Generic.Dictionary<string, string> ComandoAux)
        {
            this.lcadena = string.Empty;
            // Sends the quantity with three decimals, which matches DecimalesCantidad, and the
            // price rounded to two. For example, quantity 2, price 10.555 and rate "16" are sent
            // as "2.000", "10.56" and "1600".
            this.lcadena = PFrenglon(
                descripcion,
                devolverCatidadEnString(cantidad, 3),
                devolverCatidadEnString(Math.Round(precio,2), 2),
                this.devolverTasa(tasa));
            // A nonzero discount adds a second line labelled "Descuento", with the same quantity
            // made negative and montoDescuento as its amount; for a quantity of 2, that quantity
            // is sent as "-2.000".
            if (descuento != 0)
                this.lcadena = PFrenglon(
                    "Descuento",
                    "-" + devolverCatidadEnString(cantidad, 3),
                    devolverCatidadEnString(Math.Round(montoDescuento, 2), 2),
                    this.devolverTasa(tasa));
            // Always returns true; the printer replies are kept in lcadena but never checked.
            return true;
        }

        public override bool RenglonesDevolucion(
            string tasa,
            decimal cantidad,
            decimal precio,
            string descripcion,
            string codigo,
            decimal descuento,
            System.Collections.Generic.Dictionary<string, string> ComandoAux)
        {
            this.lcadena = string.Empty;
            // Descriptions longer than 40 characters are cut to their first 40 characters before
            // sending.
            if (descripcion.Length <= 40)
                this.lcadena = PFrenglon(
                    descripcion,
                    devolverCatidadEnString(cantidad, 3),
                    devolverCatidadEnString(Math.Round(precio,2), 2),
                    this.devolverTasa(tasa));
            else
                this.lcadena = PFrenglon(
                    descripcion.Substring(0, 40),
                    devolverCatidadEnString(cantidad, 3),
                    devolverCatidadEnString(Math.Round(precio,2), 2),
                    this.devolverTasa(tasa));
            // Here the discount line's amount is worked out as a percentage of the price: a price
            // of 50 with descuento 10 gives "5.00".
            if (descuento != 0)
                this.lcadena = PFrenglon(
                    "Descuento", "-" + devolverCatidadEnString(cantidad, 3), devolverCatidadEnString(Math.Round((precio * descuento) / 100, 2), 2), this.devolverTasa(tasa));

            return true;
        }

        public override bool CierreFacturaParcial3085(
            decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            // Both partial-close entry points delegate with an empty footer, so they behave the
            // same way.
            return this.CierreFacturaParcialInterno(
                descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
        }

        public override bool CierreFacturaParcial(
            decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            return this.CierreFacturaParcialInterno(
                descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
        }
        public override bool CierreFacturaParcialInterno(
            decimal descuento,
            decimal recargo,
            decimal montoDdescuento,
            decimal montoRecargo,
            string MensajeFooter)
        {
            // Only the discount percentage reaches the printer: a value of 10 is sent as
            // "90000000" via devolverDescuentoString. The method returns true whatever the reply
            // is.
            if (descuento != 0)
            {
                var resultado = PFDescuento("Descuento Glob.", devolverDescuentoString(descuento));
            }

            return true;
        }

        public override int CierreFacturaFinal(
            int tipo,
            string telef,
            string direc,
            string vendedor,
            string turno,
            string num_fac,
            string caja,
            string sucursal,
            string cajero,
            string totalItems,
            string vuelto,
            decimal totalPag,
            System.Collections.Generic.Dictionary<string, decimal> formPago)
        {
            // Each field is first normalized from null to empty and then cut to 50 characters, so
            // later Length calls cannot throw on null input.
            vendedor = string.IsNullOrEmpty(vendedor) ? string.Empty : vendedor;
            if (vendedor.Length > 50)
                vendedor = vendedor.Substring(0, 50);

            turno = string.IsNullOrEmpty(turno) ? string.Empty : turno;
            if (turno.Length > 50)
                turno = turno.Substring(0, 50);

            num_fac = string.IsNullOrEmpty(num_fac) ? string.Empty : num_fac;
            if (num_fac.Length > 50)
                num_fac = num_fac.Substring(0, 50);

            caja = string.IsNullOrEmpty(caja) ? string.Empty : caja;
            if (caja.Length > 50)
                caja = caja.Substring(0, 50);

            sucursal = string.IsNullOrEmpty(sucursal) ? string.Empty : sucursal;
            if (sucursal.Length > 50)
                sucursal = sucursal.Substring(0, 50);

            cajero = string.IsNullOrEmpty(cajero) ? string.Empty : cajero;
            if (cajero.Length > 50)
                cajero = cajero.Substring(0, 50);

            // Labels are added before the cut, so they count toward the 50 characters: a
            // 45-character phone becomes 55 characters with "Telefono: " and is then trimmed to
            // 50.
            telef = string.IsNullOrEmpty(telef) ? string.Empty : "Telefono: " + telef;
            if (telef.Length > 50)
                telef = telef.Substring(0, 50);

            direc = string.IsNullOrEmpty(direc) ? string.Empty : "Direccion: " + direc;
            if (direc.Length > 50)
                direc = direc.Substring(0, 50);

            totalItems = string.IsNullOrEmpty(totalItems) ? string.Empty : "Cantidad Items: " + totalItems;
            if (totalItems.Length > 50)
                totalItems = totalItems.Substring(0, 50);

            vuelto = string.IsNullOrEmpty(vuelto) ? string.Empty : "Cambio: " + vuelto;
            if (vuelto.Length > 50)
                vuelto = vuelto.Substring(0, 50);

            this.lcadena = string.Empty;
            // Only num_fac, direc, telef and vuelto are printed, in that order; an empty value is
            // still sent as an empty line.
            this.lcadena = PFTfiscal(num_fac);
            this.lcadena = PFTfiscal(direc);
            this.lcadena = PFTfiscal(telef);
            this.lcadena = PFTfiscal(vuelto);
            
            // PFtotal closes the invoice; the method returns 1 regardless of the reply.
            this.lcadena = PFtotal();
            return 1;
        }

        public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag,
            System.Collections.Generic.Dictionary<string, decimal> formPago, decimal pBaseIGTF)
        {

            string igtf;
            string str = string.Empty;
            // The IGTF base amount is formatted by DecimalToStringPrint with arguments 18 and 2,
            // and leading zeros are stripped before it is sent in the raw command.
            str = this.DecimalToStringPrint(pBaseIGTF, 18, 2);
            str = str.TrimStart('0');
            igtf = "E|B|" + str;
            // The IGTF command goes out before the payment lines, the footer and PFtotal.
            PFComando(igtf);
            if (formPago != null)
            {
                string total;
                // Payment lines follow the order of Impresora.dicformasDePago, and only for keys
                // that formPago also holds.
                foreach (var keyValue in Impresora.dicformasDePago)
                {
                    if (formPago.ContainsKey(keyValue.Key))
                    {
                        // Zero and negative amounts are skipped; a positive one prints as the
                        // payment name, a space, and the amount with two decimals, such as
                        // "150.50".
                        if (formPago[keyValue.Key] > 0)
                        {
                            total = devolverCatidadEnString(formPago[keyValue.Key], 2);
                            PFTfiscal($"{keyValue.Value} {total}");
                        }
                    }
                }
            }


            vendedor = string.IsNullOrEmpty(vendedor) ? string.Empty : vendedor;
            if (vendedor.Length > 50)
                vendedor = vendedor.Substring(0, 50);

            turno = string.IsNullOrEmpty(turno) ? string.Empty : turno;
            if (turno.Length > 50)
                turno = turno.Substring(0, 50);

            num_fac = string.IsNullOrEmpty(num_fac) ? string.Empty : num_fac;
            if (num_fac.Length > 50)
                num_fac = num_fac.Substring(0, 50);

            caja = string.IsNullOrEmpty(caja) ? string.Empty : caja;
            if (caja.Length > 50)
                caja = caja.Substring(0, 50);

            sucursal = string.IsNullOrEmpty(sucursal) ? string.Empty : sucursal;
            if (sucursal.Length > 50)
                sucursal = sucursal.Substring(0, 50);

            cajero = string.IsNullOrEmpty(cajero) ? string.Empty : cajero;
            if (cajero.Length > 50)
                cajero = cajero.Substring(0, 50);

            telef = string.IsNullOrEmpty(telef) ? string.Empty : "Telefono: " + telef;
            if (telef.Length > 50)
                telef = telef.Substring(0, 50);

            direc = string.IsNullOrEmpty(direc) ? string.Empty : "Direccion: " + direc;
            if (direc.Length > 50)
                direc = direc.Substring(0, 50);

            totalItems = string.IsNullOrEmpty(totalItems) ? string.Empty : "Cantidad Items: " + totalItems;
            if (totalItems.Length > 50)
                totalItems = totalItems.Substring(0, 50);

            vuelto = string.IsNullOrEmpty(vuelto) ? string.Empty : "Cambio: " + vuelto;
            if (vuelto.Length > 50)
                vuelto = vuelto.Substring(0, 50);

            this.lcadena = string.Empty;
            this.lcadena = PFTfiscal(num_fac);
            this.lcadena = PFTfiscal(direc);
            this.lcadena = PFTfiscal(telef);
            this.lcadena = PFTfiscal(vuelto);

            // Closes the invoice; the method returns 1 whatever PFtotal replies.
            this.lcadena = PFtotal();
            return 1;
        }

        public override bool CierreDevolucion(
            int tipo,
            string telef,
            string direc,
            string vendedor,
            string turno,
            string num_fac,
            string caja,
            string sucursal,
            string cajero,
            string totalItems,
            string vuelto)
        {
            vendedor = string.IsNullOrEmpty(vendedor) ? string.Empty : vendedor;
            if (vendedor.Length > 50)
                vendedor = vendedor.Substring(0, 50);

            turno = string.IsNullOrEmpty(turno) ? string.Empty : turno;
            if (turno.Length > 50)
                turno = turno.Substring(0, 50);

            num_fac = string.IsNullOrEmpty(num_fac) ? string.Empty : num_fac;
            if (num_fac.Length > 50)
                num_fac = num_fac.Substring(0, 50);

            caja = string.IsNullOrEmpty(caja) ? string.Empty : caja;
            if (caja.Length > 50)
                caja = caja.Substring(0, 50);

            sucursal = string.IsNullOrEmpty(sucursal) ? string.Empty : sucursal;
            if (sucursal.Length > 50)
                sucursal = sucursal.Substring(0, 50);

            cajero = string.IsNullOrEmpty(cajero) ? string.Empty : cajero;
            if (cajero.Length > 50)
                cajero = cajero.Substring(0, 50);


            // Unlike the invoice footer, these labels have no colon or space, so the phone text
            // follows "Telefono" directly.
            telef = string.IsNullOrEmpty(telef) ? string.Empty : "Telefono" + telef;
            if (telef.Length > 50)
                telef = telef.Substring(0, 50);

            direc = string.IsNullOrEmpty(direc) ? string.Empty : "Direccion" + direc;
            if (direc.Length > 50)
                direc = direc.Substring(0, 50);

            totalItems = string.IsNullOrEmpty(totalItems) ? string.Empty : "Cantidad Items: " + totalItems;
            if (totalItems.Length > 50)
                totalItems = totalItems.Substring(0, 50);

            vuelto = string.IsNullOrEmpty(vuelto) ? string.Empty : "Cambio: " + vuelto;
            if (vuelto.Length > 50)
                vuelto = vuelto.Substring(0, 50);


            this.lcadena = string.Empty;
            // The refund footer prints direc, telef and then num_fac, an order different from the
            // invoice footer's.
            this.lcadena = PFTfiscal(direc);
            this.lcadena = PFTfiscal(telef);
            this.lcadena = PFTfiscal(num_fac);
            this.lcadena = PFtotal();
            // Unlike CierreFacturaFinal, success here depends on PFtotal answering "OK".
            return this.lcadena == "OK";
        }

        public override bool CierreDevolucion(
            int tipo,
            string telef,
            string direc,
            string vendedor,
            string turno,
            string num_fac,
            string caja,
            string sucursal,
            string cajero,
            string totalItems,
            string vuelto,
            decimal biIGTF)
        {

            string igtf;
            string str = string.Empty;
            str = this.DecimalToStringPrint(biIGTF, 18, 2);
            str = str.TrimStart('0');
            igtf = "E|B|" + str;
            // The IGTF command is sent first, before any footer lines; this overload prints no
            // payment lines.
            PFComando(igtf);

            vendedor = string.IsNullOrEmpty(vendedor) ? string.Empty : vendedor;
            if (vendedor.Length > 50)
                vendedor = vendedor.Substring(0, 50);

            turno = string.IsNullOrEmpty(turno) ? string.Empty : turno;
            if (turno.Length > 50)
                turno = turno.Substring(0, 50);

            num_fac = string.IsNullOrEmpty(num_fac) ? string.Empty : num_fac;
            if (num_fac.Length > 50)
                num_fac = num_fac.Substring(0, 50);

            caja = string.IsNullOrEmpty(caja) ? string.Empty : caja;
            if (caja.Length > 50)
                caja = caja.Substring(0, 50);

            sucursal = string.IsNullOrEmpty(sucursal) ? string.Empty : sucursal;
            if (sucursal.Length > 50)
                sucursal = sucursal.Substring(0, 50);

            cajero = string.IsNullOrEmpty(cajero) ? string.Empty : cajero;
            if (cajero.Length > 50)
                cajero = cajero.Substring(0, 50);


            telef = string.IsNullOrEmpty(telef) ? string.Empty : "Telefono" + telef;
            if (telef.Length > 50)
                telef = telef.Substring(0, 50);

            direc = string.IsNullOrEmpty(direc) ? string.Empty : "Direccion" + direc;
            if (direc.Length > 50)
                direc = direc.Substring(0, 50);

            totalItems = string.IsNullOrEmpty(totalItems) ? string.Empty : "Cantidad Items: " + totalItems;
            if (totalItems.Length > 50)
                totalItems = totalItems.Substring(0, 50);

            vuelto = string.IsNullOrEmpty(vuelto) ? string.Empty : "Cambio: " + vuelto;
            if (vuelto.Length > 50)
                vuelto = vuelto.Substring(0, 50);


            this.lcadena = string.Empty;
            this.lcadena = PFTfiscal(direc);
            this.lcadena = PFTfiscal(telef);
            this.lcadena = PFTfiscal(num_fac);
            this.lcadena = PFtotal();
            return this.lcadena == "OK";
        }

        public override bool DevuelveRenglon(
            string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento)
        {
            // Negative quantities are turned positive before sending.
            if (cantidad < 0)
                cantidad = cantidad * new decimal(-1);
            // Descriptions are limited to 39 characters here, one fewer than in
            // RenglonesDevolucion.
            if (descripcion.Length > 39)
                descripcion = descripcion.Substring(0, 39);
            this.lcadena = string.Empty;
            // Applies the percentage discount to the unit price: a price of 100 with descuento 15
            // gives 85.
            decimal precioDesc = precio - ((precio * descuento) / 100);
            // Quantity and price are converted from decimal to double for Item_Fiscal, along with
            // the fixed "m" argument and the rate code. The method returns true without checking
            // the reply.
            lcadena = Mi_enlace.Item_Fiscal("m", descripcion, this.devolverTasa(tasa), (double)cantidad, (double)precioDesc);
            return true;
        }

        public override bool AnularFactura()
        {
            try
            {
                // Any exception counts as a failure, and success is reported only on an "OK" reply.
                this.lcadena = PFCancelaDoc("C", "0");
            }
            catch (Exception)
            {
                return false;
            }

            return this.lcadena == "OK";
        }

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
            return false;
        }

        public override bool CapacidadDevuelveRparcial()
        {
            return true;
        }

        public override bool AbreDocumentoNOFiscal()
        {
            // Opens a non-fiscal document; lines are added with RenglonDocumentoNOFiscal and the
            // document is finished with CierreDocumentoNOFiscal.
            return PFAbreNF() == "OK";
        }

        public override bool RenglonDocumentoNOFiscal(string linea)
        {
            return PFLineaNF(linea) == "OK";
        }

        public override bool CierreDocumentoNOFiscal(string linea)
        {
            // Closes the non-fiscal document without printing the linea argument.
            return PFCierraNF() == "OK";
        }

        public override string UltimoZ()
        {
            // Polls while the status reply is "TO", sleeping 20 ms each time. The counter goes up
            // by 20 and stops once it passes 10000, which allows at most 501 retries, about ten
            // seconds of sleep.
            string estado = PFestatus("N");

            for (int i = 0; estado == "TO" && i <= 10000; estado = PFestatus("N"))
            {
                System.Threading.Thread.Sleep(20);
                i += 20;
            }

            // The Z number is taken from PFultimo, not from the status reply. The loop above only
            // waits for the printer to stop answering "TO", and it moves on even if the printer is
            // still timing out.
            estado = PFultimo();

            // Takes 4 characters starting at index 61; an empty reply, or one shorter than 61
            // characters, gives an empty string.
            if (!string.IsNullOrEmpty(estado) && estado.Length >= 61)
                estado = estado.Substring(61, 4);
            else
                estado = string.Empty;
            return estado;
        }

        public override string UltimaFactura()
        {
            string estado = PFestatus("N");
            for (int i = 0; estado == "TO" && i <= 10000; estado = PFestatus("N"))
            {
                System.Threading.Thread.Sleep(20);
                i += 20;
            }
            estado = PFultimo();

            // Takes 8 characters starting at index 43 of the PFultimo reply; an empty or shorter
            // reply gives an empty string.
            if (!string.IsNullOrEmpty(estado) && estado.Length >= 43)
                estado = estado.Substring(43, 8);
            else
                estado = string.Empty;
            return estado;
        }

        public override string UltimaNC()
        {
            // Uses status "T" instead of "N" and reads 8 characters at index 33 of the PFultimo
            // reply.
            string estado = PFestatus("T");
            for (int i = 0; estado == "TO" && i <= 10000; estado = PFestatus("T"))
            {
                System.Threading.Thread.Sleep(20);
                i += 20;
            }
            estado = PFultimo();

            if (!string.IsNullOrEmpty(estado) && estado.Length >= 33)
                estado = estado.Substring(33, 8);
            else
                estado = string.Empty;
            return estado;
        }

        public override string SerialImpre()
        {
            string estado = PFSerial();
            // Polls PFSerial itself while it answers "TO", then reads 10 characters starting at
            // index 10 of the PFultimo reply.
            for (int i = 0; estado == "TO" && i <= 10000; estado = PFSerial())
            {
                System.Threading.Thread.Sleep(20);
                i += 20;
            }
            estado = PFultimo();

            if (!string.IsNullOrEmpty(estado) && estado.Length >= 10)
                estado = estado.Substring(10, 10);
            else
                estado = string.Empty;
            return estado;
        }

        public override bool ProbarConexion()
        {
            // A "TO" reply counts as a failed connection here, with no retry.
            return PFestatus("N") == "OK";
        }

        public override bool PermiteRecargoGlobal()
        {
            return false;
        }

        public override bool AbrirGaveta()
        {
            // Returns true without any call to the printer.
            return true;
        }

        public override bool RenglonesComentario(string linea)
        {
            int pos_ = 0;

            // Text is capped at 150 characters and then sent in blocks of 50. For example, 120
            // characters produce three PFTfiscal calls of 50, 50 and 20 characters, and an empty
            // line produces none.
            if (linea.Length > 150)
                linea = linea.Substring(0, 150);

            for (int i = 0; i < linea.Length; i++)
            {
                if (i % 50 == 0)
                {
                    string bloque = string.Empty;
                    // The block starts at pos_, which always equals i when i is a multiple of 50;
                    // the last block takes only the characters that remain.
                    bloque = linea.Substring(pos_, linea.Length - i >= 50 ? 50 : linea.Length - i);
                    string respuesta = PFTfiscal(bloque);
                    pos_ = i + 50;
                }
            }

            return true;
        }

        public override bool ManejaComentario()
        {
            return true;
        }

        public override void imprimeComentarioFinal(
            string comentario,
            string vendedor,
            string turno,
            string num_fac,
            string caja,
            string sucursal,
            string supervisor,
            string items)
        {
            // Datos personalizados en XML
            if (comentario.ToLower().Contains("<custom>"))
            {
                System.Xml.Linq.XDocument xmlAux = System.Xml.Linq.XDocument.Parse(comentario);
                // Every linea under P501 is printed in document order. The other arguments are not
                // printed on this path.
                System.Collections.Generic.IEnumerable<System.Xml.Linq.XElement> elementos = xmlAux.Element("custom").Descendants("P501").Descendants("linea");
                foreach (System.Xml.Linq.XElement elemento in elementos)
                {
                    PFTfiscal(elemento.Value);
                }

            }
            else
            {
                // Without XML, each non-empty field is printed in the order comentario, vendedor,
                // turno, caja, sucursal, supervisor and items; num_fac is never printed.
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

        public override bool CierreDevolucionParcial(
            decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo)
        {
            // Uses the same conversion as the invoice discount but with the label "Descuento
            // Global": a value of 10 is sent as "90000000". The method returns true whatever the
            // reply is.
            if (descuento != 0)
                PFDescuento("Descuento Global", this.devolverDescuentoString(descuento));

            return true;
        }

        public override short TipoComentarioRenglon()
        {
            return 3;
        }

        public override bool ReimprimirFactura(string sNumeroFiscal)
        {
            // Returns true without printing anything; ReimprimeFactura reports false for this
            // printer.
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

        public override int DecimalesCantidad()
        {
            // Matches the three decimals used for quantities when lines are sent.
            return 3;
        }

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

        /// <summary>
        /// Reports IGTF support; the overloads taking an IGTF base amount are the ones that send
        /// the extra PFComando.
        /// </summary>
        public override bool manejaIGTF()
        {
            return true;
        }

        public override string validarTasas(System.Collections.Generic.Dictionary<string, decimal> pTasasImpuestos)
        {
            string res;
            string[] separator = new string[] { "," };
            string[] subs = new string[] { };
            string general;
            string reducido;
            string adicional;
            string mensaje = string.Empty;

            // OBTENER ESTADO DE LAS TASAS
            res = PFestatus("W");
            // The rates are read from the PFultimo reply that follows the "W" status request, not
            // from the PFestatus return value.
            string last = PFultimo();
            string est = last;
            // Trailing NUL characters are stripped before splitting on commas. The reply must have
            // at least ten fields, or the indexing below throws IndexOutOfRangeException.
            subs = est.TrimEnd('\0').Split(separator, System.StringSplitOptions.None);

            // Fields 7, 8 and 9 hold the general, reduced and additional rates, as text compared
            // directly against the system values.
            general = subs[7];
            reducido = subs[8];
            adicional = subs[9];

            //IMPUESTO IVA
            string impuestoIVA = "0300";
            // Each configured rate is formatted by DecimalToStringPrint with arguments 2 and 2 and
            // compared with ordinal string equality. Keys other than "G", "R" and "A" are ignored.
            foreach (var keyValue in pTasasImpuestos)
            {
                var valorTasa = this.DecimalToStringPrint(keyValue.Value, 2, 2);
                // The first mismatch returns its Spanish message immediately, so later rates are
                // not checked.
                if (keyValue.Key.Equals("G"))
                    if (!valorTasa.Equals(general))
                        return mensaje = "La tasa General de la impresora no coincide con el valor configurado en el sistema.";

                if (keyValue.Key.Equals("R"))
                    if (!valorTasa.Equals(reducido))
                        return mensaje = "La tasa Reducida de la impresora no coincide con el valor configurado en el sistema.";

                if (keyValue.Key.Equals("A"))
                    if (!valorTasa.Equals(adicional))
                        return mensaje = "La tasa Adicional para bienes de consumo de la impresora no coincide con el valor configurado en el sistema.";
            }
            // An empty string means every checked rate matched, or that no G, R or A key was
            // present.
            return mensaje;
        }
        #endregion
    }
}


#pragma warning restore 1591
