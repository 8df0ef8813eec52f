/*
 * Drives a fiscal printer through the static FPtest.FPctrl calls, turning invoice, credit-note,
 * report and non-fiscal text requests from the Impresora base class into command strings sent over
 * a serial port. Each sending method builds its command in the shared field lcadena, sends it with
 * SendCmd, and treats a return of 1, kept in iRet, as success; status and error are overwritten on
 * every send. Headers, the final closes and the data queries close and reopen the port first,
 * while the item, partial-close and X-report methods use whatever connection is already open. That
 * port handling fits an invoice run as EncabezadoFactura, RenglonesFactura per item,
 * CierreFacturaParcial and then CierreFacturaFinal, which closes the port again; credit notes
 * follow the same shape with the Devolucion methods.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using FPxControlCOM = FPtest.FPctrl;

namespace Impresora
{
    /// <summary>
    /// All calls share one set of mutable fields, so concurrent use of a single instance
    /// interleaves commands and results.
    /// </summary>
    public class BMCCAMEL : Impresora
    {
        #region Variables de la impresoras
        /// <summary>
        /// Last command string built; every sending method overwrites it before calling SendCmd.
        /// </summary>
        public string lcadena;
        /// <summary>
        /// Holds the result of the most recent OpenFpctrl, CloseFpctrl or CheckFprinter call made
        /// by a method that assigns it.
        /// </summary>
        public bool bRet;
        public String _puerto;
        /// <summary>
        /// Port name handed to OpenFpctrl; a change takes effect only at the next method that
        /// reopens the port.
        /// </summary>
        public String PuertoImpresora
        {
            get { return _puerto; }
            set { _puerto = value; }
        }
        /// <summary>
        /// Return code of the latest SendCmd, CheckFprinter or UploadReportCmd call, where 1 means
        /// success. Methods that send nothing, or send only conditionally, return a value based on
        /// whatever an earlier call left here.
        /// </summary>
        public int iRet = 0;
        /// <summary>
        /// Filled by reference on each SendCmd and UploadReportCmd call and overwritten by the next
        /// one.
        /// </summary>
        public int status = 0;
        public int error = 0;


        #endregion

        /// <summary>
        /// Defaults to COM1; no port is opened until a method calls OpenFpctrl.
        /// </summary>
        public BMCCAMEL()
        {
            PuertoImpresora = "COM1";
        }

        public BMCCAMEL(String Puerto)
        {
            PuertoImpresora = Puerto;
        }

        /// <summary>
        /// Opens the port without closing it first and leaves it open after the command.
        /// </summary>
        public override bool ReporteZ()
        {
            bRet = FPtest.FPctrl.OpenFpctrl(this.PuertoImpresora);

            iRet = FPtest.FPctrl.SendCmd(ref status, ref error, "I0Z");
            if (iRet == 1)
                return true;
            else
                return false;
        }

        /// <summary>
        /// Unlike ReporteZ this does not open the port, so it relies on a connection opened by an
        /// earlier call.
        /// </summary>
        public override bool ReporteX()
        {
            iRet = FPtest.FPctrl.SendCmd(ref status, ref error, "I0X");
            if (iRet == 1)
                return true;
            else
                return false;
        }

        /// <summary>
        /// Closing before opening resets any connection left by earlier steps, and the port is
        /// closed again after the single command, so this ends the invoice's use of the port.
        /// </summary>
        public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<string, decimal> formPago)
        {
            var resultado = string.Empty;
            bRet = FPtest.FPctrl.CloseFpctrl();

            bRet = FPtest.FPctrl.OpenFpctrl(this.PuertoImpresora);
            // Any tipo other than 2 sends "101". The method returns 1 when the printer took it and 0
            // otherwise.
            if (tipo == 2)
                lcadena = "f01000000000000";
            else
                lcadena = "101";
            iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);
            bRet = FPtest.FPctrl.CloseFpctrl();
            return iRet == 1 ? 1 : 0;
        }

        /// <summary>
        /// Reopens the port like CierreFacturaFinal but leaves it open afterwards.
        /// </summary>
        public override bool CierreDevolucion(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto)
        {
            bRet = FPtest.FPctrl.CloseFpctrl();

            bRet = FPtest.FPctrl.OpenFpctrl(this.PuertoImpresora);
            // The close command "3" comes before "f01000000000000". True is returned only if the
            // printer took both.
            lcadena = "3";//Cierra venta de Notas de Crédito
            iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);

            lcadena = "f01000000000000";
            // The second command is sent regardless of the first result, because its SendCmd call
            // is the left operand of && and is always evaluated.
            iRet = (FPtest.FPctrl.SendCmd(ref status, ref error, lcadena) == 1 && iRet == 1) ? 1 : 0;


            return iRet == 1;
        }

        /// <summary>
        /// Sends one credit-note line in an alternate layout: an optional discount command first,
        /// then tax code, price, quantity and description in a single command. The result reflects
        /// only the item command, since it is sent last.
        /// </summary>
        public override bool DevuelveRenglon(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento)
        {
            string cantidadDecimales = "00000000";
            string precioSec;
            precioSec = "0000000000";

            string tempDato = string.Empty;
            decimal pruebadec = 0;
            double pdouble = 0;

            int parteentera = 0, cantdec = 0;
            string strporcDecuento = string.Empty;
            string strTemp = string.Empty;
            // The discount percentage is encoded as two integer digits plus two hundredths digits,
            // truncating anything finer; 7.25 gives "0725". A value of 100 or more yields three
            // integer digits.
            if (descuento > 0)
            {
                parteentera = (int)decimal.Truncate(descuento);
                cantdec = (int)decimal.Truncate((descuento - parteentera) * 100);
                strporcDecuento = string.Format("{0:00}", parteentera);
                strporcDecuento += string.Format("{0:00}", cantdec);

                lcadena = "ð-";
                lcadena += strporcDecuento;
                iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);
            }

            // The rate must match one of these exact comma-decimal strings; "16" or "16.00" falls
            // to the default single space.
            switch (tasa)
            {
                case "12,00":
                case "16,00":
                    lcadena = "¡";
                    break;
                case "8,00":
                    lcadena = "¢";
                    break;
                case "22,00":
                    lcadena = "£";
                    break;
                default:
                    lcadena = " ";
                    break;
            }



            // The sign is dropped so a negative returned quantity encodes like a positive one.
            if (cantidad < 0) cantidad *= -1;
            pruebadec = cantidad * 1000;
            // Quantity is encoded as five integer digits plus a three-digit field holding
            // thousandths, as in RenglonesDevolucion. Example: 2.5 gives "00002" plus "500".
            parteentera = (int)decimal.Truncate(cantidad);
            cantdec = (int)decimal.Truncate((cantidad - parteentera) * 1000);
            strTemp = string.Format("{0:00000}", parteentera);
            strTemp += string.Format("{0:000}", cantdec);

            // Price field: eight integer digits plus two hundredths digits, with further decimals
            // truncated; 15.759 gives "0000001575".
            parteentera = (int)decimal.Truncate(precio);
            cantdec = (int)decimal.Truncate((precio - parteentera) * 100);
            strporcDecuento = string.Format("{0:00000000}", parteentera);
            strporcDecuento += string.Format("{0:00}", cantdec);

            pruebadec = cantidad * 1000;
            cantidadDecimales += pruebadec.ToString();
            precioSec += pdouble.ToString();


            // The trimmed description is cut to 36 characters.
            lcadena += strporcDecuento + strTemp + (descripcion.Trim().Length > 36 ? descripcion.Trim().Substring(0, 36) : descripcion.Trim());
            iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);

            if (iRet == 1)
                return true;
            else
                return false;
        }

        /// <summary>
        /// Sends a single fixed command on the already open connection and reports whether the
        /// printer accepted it.
        /// </summary>
        public override bool LimpiaBuffer()
        {
            lcadena = "e";
            iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);
            if (iRet == 1)
                return true;
            else
                return false;
        }

        /// <summary>
        /// Does not open the port; it acts on the connection left by the invoice methods.
        /// </summary>
        public override bool AnularFactura()
        {
            lcadena = "7";
            iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);
            if (iRet == 1)
                return true;
            else
                return false;
        }

        /// <summary>
        /// Both public partial-close entry points pass an empty footer, so neither reaches the
        /// DECRETO3085 branch of CierreFacturaParcialInterno.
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
        /// Sends the subtotal command "3" first, then at most one global adjustment. Discount and
        /// surcharge percentages are netted into a single command: descuento 10 with recargo 4
        /// sends "p-0600", and descuento 2 with recargo 5.5 sends "p+0350". Equal nonzero values
        /// take the p- branch and send a zero percentage.
        /// </summary>
        public override bool CierreFacturaParcialInterno(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo, string MensajeFooter)
        {
            var resultado = false;
            int parteentera, cantdec;
            string strporcDecuento = string.Empty;

            lcadena = "3";
            iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);
            if (descuento > 0 || recargo > 0)
            {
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
                parteentera = (int)decimal.Truncate(recargo);
                cantdec = (int)decimal.Truncate((recargo - parteentera) * 100);
                strporcDecuento = string.Format("{0:00}", parteentera);
                strporcDecuento += string.Format("{0:00}", cantdec);
                string ssss = "0000";
                recargo *= 100;
                ssss = recargo.ToString();
                ssss = "0000" + strporcDecuento;

                lcadena += strporcDecuento;
                iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);
                if (iRet == 1)
                    resultado = true;
                else
                    resultado = false;
            }
            else
            {
                // The footer lines are sent only for the exact, case-sensitive marker DECRETO3085,
                // and their send results do not affect the returned value.
                if (MensajeFooter.Equals("DECRETO3085"))
                {
                    lcadena = "i00SE APLICARA REBAJA DEL I.V.A.";
                    iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);
                    lcadena = "i01SEGUN DECRETO 3.085/G.0.41.239";
                    iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);
                }
                // Without an adjustment this returns true whatever the "3" command returned.
                resultado = true;
            }

            return resultado;
        }

        /// <summary>
        /// Resets the connection, checks the printer, and sends header lines numbered i01 to i06.
        /// The result reflects only the last header line sent.
        /// </summary>
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit)
        {
            FPtest.FPctrl.CloseFpctrl();
            FPtest.FPctrl.OpenFpctrl(this.PuertoImpresora);
            bRet = (FPtest.FPctrl.CheckFprinter() == 1 ? true : false);
            // An address containing "<custom>" in any letter case is treated as an XML block of
            // preformatted header lines instead of a plain address.
            if (!direccion.ToLower().Contains("<custom>".ToLower()))
            {
                lcadena = "i01Cliente: " + cliente;
                iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);
                lcadena = "i02C.I./R.I.F. : " + rif;
                iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);
                // The first address line holds at most 29 characters through FuncionLeft.
                lcadena = "i03Dirc: " + FuncionLeft(direccion, 29);
                iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);
                if (direccion.Length > 29)
                {
                    // For an address longer than 29 characters, the second line goes on from index
                    // 29. Above 60 characters only 29 more are taken. Example: a 70-character
                    // address prints characters 0 to 28 and 29 to 57.
                    lcadena = "i04" + ((direccion.Length > 60) ? direccion.Substring(29, 29) : direccion.Substring(29, direccion.Length - 29));
                    iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);
                }
                lcadena = "i05Tlf: " + telefono;
                iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);
                lcadena = "i06Numero: " + Nfact_profit;
                iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);
            }
            else
            {
                // The whole address must be well-formed XML whose root element is named exactly
                // custom; lines come from linea elements under I200, or under I201 when I200
                // yields none.
                System.Xml.Linq.XDocument oDoc = System.Xml.Linq.XDocument.Parse(direccion);
                int conteo = 1;
                var i2 = oDoc.Element("custom").Descendants("I200").Descendants("linea");
                if (i2.Count() == 0) i2 = oDoc.Element("custom").Descendants("I201").Descendants("linea");
                foreach (var info in i2)
                {
                    // Lines are numbered from i01 upward with a two-digit counter, so the tenth
                    // line is i10.
                    lcadena = "i" + conteo.ToString("0#") + info.Value;
                    iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);
                    conteo++;
                }
            }

            // If the custom block has no linea elements nothing is sent here, and the result comes
            // from iRet as left by an earlier call.
            if (iRet == 1)
                return true;
            else
                return false;
        }

        /// <summary>
        /// This overload sends nothing and always reports success.
        /// </summary>
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string tipo, string ncf, string exonerado)
        {
            return true;
        }

        /// <summary>
        /// Sends one invoice line as tax code, ten-digit price, eight-digit quantity and up to 36
        /// description characters, optionally followed by a discount command. Example: tasa "16",
        /// precio 15.75, cantidad 2 and description "Cafe" give "!000000157500002000Cafe".
        /// </summary>
        public override bool RenglonesFactura(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, decimal montoDescuento, Dictionary<string, string> ComandoAux)
        {
            string cantidadDecimales = "00000000";
            string precioSec;
            precioSec = "0000000000";
            decimal pruebadec = 0;

            pruebadec = cantidad * 1000;
            // Quantity field: five integer digits plus three digits holding thousandths. Example:
            // 1.25 becomes "00001250". The price field follows the same rule as in
            // DevuelveRenglon, and price is sent before quantity.
            int parteentera = (int)decimal.Truncate(cantidad);
            int cantdec = (int)decimal.Truncate((cantidad - parteentera) * 1000);
            string strporcDecuento = string.Format("{0:00000}", parteentera);
            strporcDecuento += string.Format("{0:000}", cantdec);

            parteentera = (int)decimal.Truncate(precio);
            cantdec = (int)decimal.Truncate((precio - parteentera) * 100);
            string strTemp = string.Format("{0:00000000}", parteentera);
            strTemp += string.Format("{0:00}", cantdec);

            pruebadec = cantidad * 1000;
            cantidadDecimales += pruebadec.ToString();
            precioSec += "0";

            // Any entry in ComandoAux bypasses the tasa mapping. If it has no "TASA" key, the line
            // goes out exempt.
            if (ComandoAux.Count > 0)
            {
                if (ComandoAux.ContainsKey("TASA"))
                    lcadena = ComandoAux["TASA"].ToString();
                else
                    lcadena = " ";
            }
            else
            {
                decimal impuesto;

                // TryParse uses the current culture, so how a comma or period in tasa is read
                // depends on the machine's settings; a value that parses to any rate other than 8,
                // 12, 16 or 22 is sent as a single space.
                if (decimal.TryParse(tasa, out impuesto))
                {
                    if (impuesto == 12 || impuesto == 16)
                        lcadena = "!";
                    else if (impuesto == 8)
                        lcadena = "\"";
                    else if (impuesto == 22)
                        lcadena = "#";
                    else
                        lcadena = " ";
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

            lcadena += strTemp + strporcDecuento + (descripcion.Trim().Length > 36 ? descripcion.Trim().Substring(0, 36) : descripcion.Trim());
            iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);
            // A per-line discount goes in a separate "p-" command after the item, using the
            // two-plus-two digit percentage; 5.5 gives "p-0550".
            if (descuento > 0)
            {
                parteentera = (int)decimal.Truncate(descuento);
                cantdec = (int)decimal.Truncate((descuento - parteentera) * 100);
                strporcDecuento = string.Format("{0:00}", parteentera);
                strporcDecuento += string.Format("{0:00}", cantdec);

                lcadena = "p-";
                lcadena += strporcDecuento;
                iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);
            }

            // The result reflects only the last command, so with a discount it is the discount's
            // result rather than the item's.
            if (iRet == 1)
                return true;
            else
                return false;
        }

        /// <summary>
        /// Returns a constant model name without contacting the printer.
        /// </summary>
        public override string Modelo()
        {
            return "TFHKVENBMC_CAMEL";
        }

        /// <summary>
        /// Sends a fixed command and returns the text "True" or "False" according to whether the
        /// printer accepted it.
        /// </summary>
        public override string Modelo2()
        {
            lcadena = "201000000003000";
            iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);
            return (iRet == 1).ToString();
        }

        /// <summary>
        /// Sends the same header as EncabezadoFactura plus i07 with serial and invoice number and
        /// i08 with the return number. Here the port is reset and checked only in the plain-address
        /// branch; the custom-XML branch sends on the existing connection.
        /// </summary>
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol)
        {
            if (!direccion.ToLower().Contains("<custom>".ToLower()))
            {
                FPtest.FPctrl.CloseFpctrl();
                FPtest.FPctrl.OpenFpctrl(this.PuertoImpresora);

                bRet = (FPtest.FPctrl.CheckFprinter() == 1 ? true : false);
                lcadena = "i01Cliente: " + cliente;
                iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);
                lcadena = "i02C.I./R.I.F. : " + rif;
                iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);
                lcadena = "i03Dirc: " + FuncionLeft(direccion, 29);
                iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);
                if (direccion.Length > 29)
                {
                    lcadena = "i04" + ((direccion.Length > 60) ? direccion.Substring(29, 29) : direccion.Substring(29, direccion.Length - 29));
                    iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);
                }
                lcadena = "i05Tlf: " + telefono;
                iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);
                lcadena = "i06Numero: " + Nfact_profit;
                iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);

                // serial, Nfact_profit and Ndevol are trimmed here, so a null in any of them
                // throws before i07 is sent.
                lcadena = "i07Serial: " + serial.Trim() + " Fact: " + Nfact_profit.Trim();
                iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);
                lcadena = "i08Dev: " + Ndevol.Trim();
                iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);
            }
            else
            {
                System.Xml.Linq.XDocument oDoc = System.Xml.Linq.XDocument.Parse(direccion);
                int conteo = 1;
                var i2 = oDoc.Element("custom").Descendants("I200").Descendants("linea");
                if (i2.Count() == 0) i2 = oDoc.Element("custom").Descendants("I201").Descendants("linea");
                foreach (var info in i2)
                {
                    lcadena = "i" + conteo.ToString("0#") + info.Value;
                    iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);
                    conteo++;
                }
            }

            if (iRet == 1)
                return true;
            else
                return false;
        }

        /// <summary>
        /// This overload sends nothing and always reports success.
        /// </summary>
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol, string tipo, string ncf, string ncf_afec, string exonerado, string Nfac_afec)
        {
            return true;
        }

        /// <summary>
        /// Credit-note line in the same layout as RenglonesFactura but with two-character tax codes
        /// d0 to d3, and the quantity keeps its sign. The default differs by path: ComandoAux
        /// without TASA, or a numeric rate not listed, gives "d0", while a non-numeric tasa other
        /// than d1 to d3 gives a single space.
        /// </summary>
        public override bool RenglonesDevolucion(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, Dictionary<string, string> ComandoAux)
        {
            string cantidadDecimales = "0000000000";
            string precioSec = "00000000";
            string montoCantDec = "0000";
            int parteentera;
            int cantdec;
            string strTemp;
            strTemp = string.Empty;

            parteentera = (int)decimal.Truncate(cantidad);
            cantdec = (int)decimal.Truncate((cantidad - parteentera) * 1000);
            strTemp = string.Format("{0:00000}", parteentera);
            strTemp += string.Format("{0:000}", cantdec);

            cantidadDecimales += "0";
            precioSec += "0";


            parteentera = (int)decimal.Truncate(precio);
            cantdec = (int)decimal.Truncate((precio - parteentera) * 100);
            string strporcDecuento = string.Format("{0:00000000}", parteentera);
            strporcDecuento += string.Format("{0:00}", cantdec);


            // A non-empty ComandoAux takes precedence over tasa, and its TASA entry is sent
            // verbatim as the code.
            if (ComandoAux.Count > 0)
            {
                if (ComandoAux.ContainsKey("TASA"))
                    lcadena = ComandoAux["TASA"].ToString();
                else
                    lcadena = "d0";
            }
            else
            {
                decimal impuesto;
                if (decimal.TryParse(tasa, out impuesto))
                {
                    if (impuesto == 12 || impuesto == 16)
                        lcadena = "d1";
                    else if (impuesto == 8)
                        lcadena = "d2";
                    else if (impuesto == 22)
                        lcadena = "d3";
                    else
                        lcadena = "d0";
                }
                else if (tasa.Trim() == "d1" || tasa.Trim() == "d2" || tasa.Trim() == "d3")
                {
                    lcadena = tasa.Trim();
                }
                else
                {
                    lcadena = " ";
                }
            }


            lcadena += strporcDecuento + strTemp + (descripcion.Trim().Length > 36 ? descripcion.Trim().Substring(0, 36) : descripcion.Trim());
            iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);


            // The discount follows the item as "p-" plus the two-plus-two digit percentage, and
            // its result then decides the returned value.
            if (descuento > 0)
            {
                parteentera = (int)decimal.Truncate(descuento);
                cantdec = (int)decimal.Truncate((descuento - parteentera) * 100);
                strporcDecuento = string.Format("{0:00}", parteentera);
                strporcDecuento += string.Format("{0:00}", cantdec);

                descuento *= 100;
                montoCantDec = descuento.ToString();
                montoCantDec = "0000" + montoCantDec;

                lcadena = "p-" + strporcDecuento;
                iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);
            }


            if (iRet == 1)
                return true;
            else
                return false;

        }

        /// <summary>
        /// Unlike CierreFacturaParcialInterno, the subtotal command "3" is sent only when there is
        /// an adjustment; netting follows the same rule. With both percentages zero nothing is sent
        /// and the result comes from iRet as left by the preceding call.
        /// </summary>
        public override bool CierreDevolucionParcial(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo)
        {
            int parteentera, cantdec;
            string strporcDecuento = string.Empty;
            if (descuento > 0 || recargo > 0)
            {
                lcadena = "3";
                iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);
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
                parteentera = (int)decimal.Truncate(recargo);
                cantdec = (int)decimal.Truncate((recargo - parteentera) * 100);
                strporcDecuento = string.Format("{0:00}", parteentera);
                strporcDecuento += string.Format("{0:00}", cantdec);
                string ssss = "0000";
                recargo *= 100;
                ssss = recargo.ToString();
                ssss = "0000" + ssss;

                lcadena += strporcDecuento;
                iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);
            }
            if (iRet == 1)
                return true;
            else
                return false;
        }

        /// <summary>
        /// Capability flags such as this one are fixed answers and do not query the printer.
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
        /// The three non-fiscal methods differ only in prefix: 800 here and in
        /// RenglonDocumentoNOFiscal, 810 in CierreDocumentoNOFiscal. None of them opens the port.
        /// </summary>
        public override bool AbreDocumentoNOFiscal()
        {
            lcadena = "800Documento No Fiscal";
            iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);
            if (iRet == 1)
                return true;
            else
                return false;
        }

        /// <summary>
        /// linea is sent unaltered after the prefix; no length limit is applied here.
        /// </summary>
        public override bool RenglonDocumentoNOFiscal(string linea)
        {
            lcadena = "800" + linea;
            iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);
            if (iRet == 1)
                return true;
            else
                return false;
        }

        public override bool CierreDocumentoNOFiscal(string linea)
        {
            lcadena = "810" + linea;
            iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);
            if (iRet == 1)
                return true;
            else
                return false;
        }

        public override string UltimoZ()
        {
            return datos_impre(2);
        }

        public override string UltimaFactura()
        {
            return datos_impre(1);
        }

        /// <summary>
        /// Returns an empty string without querying the printer.
        /// </summary>
        public override string UltimaNC()
        {
            return string.Empty;
        }

        public override string SerialImpre()
        {
            return datos_impre(3);
        }

        /// <summary>
        /// Resets the connection and asks the printer for its state. Only ObjectDisposedException
        /// is caught, so any other exception from the control reaches the caller.
        /// </summary>
        public override bool ProbarConexion()
        {
            try
            {
                FPtest.FPctrl.CloseFpctrl();
                FPtest.FPctrl.OpenFpctrl(PuertoImpresora);
                iRet = FPtest.FPctrl.CheckFprinter();
                if (iRet == 1)
                    return true;
                else
                    return false;
            }
            catch (ObjectDisposedException)
            {
                return false;
            }
        }

        /// <summary>
        /// Returns the first iLongitud characters, or the whole string when it is shorter; with 29
        /// and a 12-character address all 12 come back. A null string throws on Length.
        /// </summary>
        public string FuncionLeft(string sCadena, int iLongitud)
        {
            string result = string.Empty;
            string ss = string.Empty;
            int maximo = 0;
            maximo = iLongitud > sCadena.Length ? sCadena.Length : iLongitud;
            for (int i = 0; i < maximo; i++)
            {
                result += sCadena[i];
            }


            return result;
        }

        public override bool PermiteRecargoGlobal()
        {
            return true;
        }

        /// <summary>
        /// Reports success even when the printer rejects the command.
        /// </summary>
        public override bool AbrirGaveta()
        {
            lcadena = "0";
            iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);

            return true;
        }

        /// <summary>
        /// Splits the comment into 20-character pieces, each sent with an "@" prefix; a
        /// 45-character text goes out as characters 0 to 19, 20 to 39 and 40 to 44. Stops at the
        /// first rejected piece.
        /// </summary>
        public override bool RenglonesComentario(string linea)
        {
            int inicio = 0;
            for (int i = 0; i < linea.Length; i++)
            {
                // The loop visits every index but acts only at multiples of 20; inicio then equals
                // i, and the piece length is capped at what remains.
                if (i % 20 == 0)
                {
                    string ss = string.Empty;
                    ss = linea.Substring(inicio, (linea.Length - i) >= 20 ? 20 : linea.Length - i);

                    lcadena = "@" + ss;
                    iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);
                    if (iRet != 1)
                        return false;

                    inicio = i + 20;
                }
            }
            // An empty line sends nothing, so the result comes from iRet as left by an earlier
            // call.
            if (iRet == 1)
                return true;
            else
                return false;
        }

        public override bool ManejaComentario()
        {
            return true;
        }

        public override bool ManejaComentarioFinal()
        {
            return false;
        }

        public string datos_impre(int opcion)
        {
            string resultado = string.Empty;
            bRet = FPtest.FPctrl.CloseFpctrl();
            bRet = FPtest.FPctrl.OpenFpctrl(PuertoImpresora);
            lcadena = "101";
            iRet = FPtest.FPctrl.SendCmd(ref status, ref error, lcadena);
            iRet = FPtest.FPctrl.UploadReportCmd(ref status, ref error, "S1", "nombre.txt");
            System.IO.StreamReader sr = new System.IO.StreamReader("nombre.txt");
            string line = null;
            switch (opcion)
            {
                case 1:
                    for (int i = 1; i <= 3; i++)
                        line = sr.ReadLine();
                    break;
                case 2:
                    for (int i = 1; i <= 7; i++)
                        line = sr.ReadLine();
                    break;
                case 3:
                    for (int i = 1; i <= 10; i++)
                        line = sr.ReadLine();
                    break;
            }
            sr.Close();

            bRet = FPtest.FPctrl.CloseFpctrl();

            return line;
        }

        public override void imprimeComentarioFinal(string comentario, string vendedor, string turno, string num_fac, string caja, string sucursal, string supervisor, string items)
        {
            throw new NotImplementedException("imprimeComentarioFinal");
        }

        public override string[] MensajeError()
        {
            throw new NotImplementedException("mensajeError");
        }

        /// <summary>
        /// Always reports true without checking status or error.
        /// </summary>
        public override bool ErrorEstatus()
        {
            return true;
        }

        public override short TipoComentarioRenglon()
        {
            return 1;
        }

        /// <summary>
        /// Sends nothing and reports success, while ReimprimeFactura below reports false.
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

        public override int DecimalesCantidad()
        {
            return 2;
        }

        public override string ModoImpre()
        {
            throw new NotImplementedException();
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
