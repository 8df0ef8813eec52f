/*
 * Drives a fiscal printer through one static Tfhka link, turning invoice, return, report and
 * status requests into text commands sent with SendCmd. A sale runs EncabezadoFactura, which
 * closes and reopens the link on PuertoImpresora, then RenglonesFactura for each item,
 * CierreFacturaParcial for a net discount or surcharge, and CierreFacturaFinal for the payments
 * and the closing "101". Returns take the matching path through EncabezadoDevolucion,
 * RenglonesDevolucion or DevuelveRenglon, CierreDevolucionParcial and CierreDevolucion. Sending
 * methods store their result in the shared port_status field, and most keep the built command in
 * lcadena, so a returned value reflects the last command sent. The counter and serial readers
 * upload status report S1 to a file and cut fixed slices from it, and failures are turned into
 * text by ObtenerError from the printer's status.
 */
#region 'USINGS'

using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using TFHKADIR;

#endregion

namespace Impresora
{
    /// <summary>
    /// Several overrides that answer capability questions, such as PermiteDescRenglon or
    /// ManejaComentario, return constants and send nothing to the printer.
    /// </summary>
    public class TFHKA_TALLY1140 : Impresora
    {
        #region Atributos

        /// <summary>
        /// Port name handed to OpenFpctrl whenever a header or ProbarConexion reopens the link; the
        /// constructor sets it once through PuertoImpresora.
        /// </summary>
        string puertoImpresora;

        /// <summary>
        /// lcadena holds the command a method is building; each sending method overwrites it, and
        /// the item encoders start it with the rate code before appending the amounts, so its value
        /// only matters within one call.
        /// </summary>
        public string lcadena = "",
        lcadena2 = "",
        lcadena3 = "";
        /// <summary>
        /// Result of the most recent SendCmd or UploadReportCmd. Because it is a field, a method
        /// that ends up sending nothing returns whatever the previous call left here.
        /// </summary>
        public bool port_status = false;

        /// <summary>
        /// Static, so every instance shares one link and each constructor call replaces it for all
        /// existing instances, while each instance keeps its own PuertoImpresora for later reopens.
        /// </summary>
        public static Tfhka Mi_Enlace;

        #endregion

        #region Constructores

        /// <summary>
        /// Defaults to the port name COM1.
        /// </summary>
        public TFHKA_TALLY1140()
            : this("COM1")
        { }

        /// <summary>
        /// The link is created on the given port, but the headers and ProbarConexion still close
        /// and reopen it before use.
        /// </summary>
        public TFHKA_TALLY1140(string puerto)
        {
            PuertoImpresora = puerto;
            Mi_Enlace = new Tfhka(puerto);
        }

        #endregion

        #region Metodos sobreescritos

        public override string[] MensajeError()
        {
            throw new System.NotImplementedException();
        }

        public override short LargoComentReng
        {
            get
            {
                return 40;
            }
        }
        #endregion

        #region Propiedades

        public string PuertoImpresora
        {
            get { return puertoImpresora; }
            set { puertoImpresora = value; }
        }

        #endregion

        public override string Modelo()
        {
            return "TFHKVENSRP280-SRP812-HKA80-TALLY1140";
        }

        /// <summary>
        /// Starts an invoice header and throws with the printer's status text if anything fails or
        /// the last header command is rejected.
        /// </summary>
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit)
        {
            try
            {
                // Closing before opening gives each invoice a fresh connection on PuertoImpresora,
                // whatever state an earlier call left the link in.
                Mi_Enlace.CloseFpctrl();
                Mi_Enlace.OpenFpctrl(PuertoImpresora);

                // AbrirGaveta sends nothing in this class and returns true, so this call has no
                // effect on the printer.
                AbrirGaveta();

                // The test is case-insensitive because of ToLower, so "<CUSTOM>" also selects the
                // XML path; the address then holds the whole document and the other arguments are
                // not used.
                if (!direccion.ToLower().Contains("<custom>"))
                {
                    // Fixed layout: lines i01, i02, i03, i05 and i06 carry client, RIF, address,
                    // phone and number, and no i04 line is sent. Each send overwrites port_status,
                    // so only the i06 result is checked at the end.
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
                    // A root element named custom is expected; a malformed document throws here, a
                    // different root makes Element return null and the next call throw, and both
                    // end in the catch below.
                    XDocument documento = XDocument.Parse(direccion);
                    int i = 1;
                    IEnumerable<XElement> datosI = documento.Element("custom")
                                                            .Descendants("I100")
                                                            .Descendants("linea");
                    // Lines come from custom/I100/linea; the custom/I101/linea lines are used only
                    // when I100 yields none, never both.
                    if (datosI.Count() == 0)
                        datosI = documento.Element("custom")
                                          .Descendants("I101")
                                          .Descendants("linea");
                    foreach (XElement dato in datosI)
                    {
                        // The "0#" format gives two digits up to 99: the first line becomes "i01"
                        // plus its text, the twelfth "i12", and a hundredth would get "i100".
                        lcadena = "i" + i.ToString("0#") + dato.Value;
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        i++;
                    }
                }

            }
            catch (Exception)
            {
                // Every exception, XML errors included, is replaced by the printer's state and
                // error text, so the original message is not carried along.
                throw new Exception(ObtenerError());
            }

            // When the custom path found no lines nothing was sent, and this tests the port_status
            // left by an earlier call.
            if (!port_status)
                throw new Exception(ObtenerError());
            else
                return port_status;
        }

        /// <summary>
        /// This overload sends nothing and reports success.
        /// </summary>
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string tipo, string ncf, string exonerado)
        {
            return true;
        }

        public override bool ReporteZ()
        {
            try
            {
                port_status = Mi_Enlace.SendCmd("I0Z");
                // Blocks the calling thread for 3000 ms after the command, whether it was accepted
                // or not.
                System.Threading.Thread.Sleep(3000);
                return port_status;
            }
            catch (Exception e)
            {
                // Rethrown as a plain Exception carrying only the message; the original exception
                // type and stack trace are dropped.
                throw new Exception(e.Message);
            }

        }

        public override bool ReporteX()
        {
            // No wait and no exception here: a rejected command shows only as the returned false.
            port_status = Mi_Enlace.SendCmd("I0X");
            return port_status;
        }

        /// <summary>
        /// Sends one sale item as rate code + price field + quantity field + 36-character
        /// description, then an optional per-item percentage discount. ComandoAux must not be null,
        /// since its Count is read first.
        /// </summary>
        public override bool RenglonesFactura(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, decimal montoDescuento, Dictionary<string, string> ComandoAux)
        {
            string ls_RegistroTempText = "00000000";
            string ls_RegistroFinalText = "0000000000";
            decimal ld_RegistroTotalText = 0;
            double ld_RegistroTotalFinalText = 0;
            string ls_RegistroDescuentoText = "0000";

            int li_Porcient;
            int li_cte;
            string ls_bufferText = String.Empty;
            String ls_lper = String.Empty;

            decimal ld_tasa;

            int li_Flag1 = 2;
            int li_Flag11 = 1;
            int li_Flag111 = 10;
            int li_Flag1111 = 8;
            int li_Flag2 = 0;
            int li_Flag22 = 2;
            int li_Flag222;
            long lg_Conver = 0;
            String ls_RegistroTemp = "";
            String ls_RegistroFinal = "";

            System.Text.StringBuilder lsb_Cadena = new StringBuilder("");
            System.Text.StringBuilder lsb_Cadena2 = new StringBuilder("");
            System.Text.StringBuilder lsb_Cadena2A = new StringBuilder("");

            // A non-empty ComandoAux overrides the tasa argument entirely: its TASA value becomes
            // the rate prefix (a space when absent) and FLAG1 sets the price decimals; a FLAG1
            // that is not an integer string makes Convert throw.
            if (ComandoAux.Count > 0)
            {
                if (ComandoAux.ContainsKey("TASA"))
                    lcadena = ComandoAux["TASA"].ToString();
                else
                    lcadena = " ";

                if (ComandoAux.ContainsKey("FLAG1"))
                    li_Flag1 = Convert.ToInt32(ComandoAux["FLAG1"].ToString());
            }
            else
            {
                // Without ComandoAux only the three codes "!", "\"" and "#" are accepted after
                // trimming; any other tasa, numeric or not, is sent as a space.
                if (tasa.Trim() == "!" || tasa.Trim() == "\"" || tasa.Trim() == "#")
                {
                    lcadena = tasa.Trim();
                }
                else
                {
                    lcadena = " ";
                }
            }

            // The quantity always uses three decimals, matching DecimalesCantidad.
            li_Flag222 = 3;

            // FLAG1 of 3 selects wide fields (price 16, quantity 17, two price decimals); any
            // other FLAG1 keeps price 10 and quantity 8 and uses FLAG1 itself as the number of
            // price decimals.
            if (li_Flag1 == 3)
            {
                li_Flag111 = 16;
                li_Flag1111 = 17;
                li_Flag22 = 2;
                ls_RegistroTemp = "";
                ls_RegistroFinal = "";
            }
            else
            {
                li_Flag111 = 10;
                li_Flag1111 = 8;
                li_Flag22 = li_Flag1;
                ls_RegistroTemp = "";
                ls_RegistroFinal = "";
            }

            // li_Flag11 becomes 1000, so the quantity's fraction is kept as three truncated
            // digits: 2.5 gives 500 and 1.2345 gives 234.
            li_Flag11 = int.Parse("1" + "".PadRight(li_Flag222, '0'));

            lg_Conver = (long)(decimal.Truncate(cantidad));
            li_Flag2 = (int)(decimal.Truncate((cantidad - lg_Conver) * li_Flag11));

            // Zeros fill in front so that integer digits plus three decimals reach the field
            // width. With width 8 and quantity 2.5: 8 - (1 + 3) = 4 zeros, then "2", then "500",
            // giving "00002500". An integer part with more than 5 digits at width 8 gives PadLeft
            // a negative count, which throws.
            lsb_Cadena.Append("".PadLeft((li_Flag1111 - (Convert.ToString(lg_Conver).Trim().Length + li_Flag222)), '0'));
            lsb_Cadena.Append(Convert.ToString(lg_Conver).Trim());

            // A zero fraction is written as "000"; otherwise it is left-padded to three digits, so
            // a fraction of 0.005 yields "005".
            if (li_Flag2 == 0)
            {
                lsb_Cadena2A.Append("".PadRight(li_Flag222, '0'));
            }
            else
            {
                lsb_Cadena2A.Append("".PadLeft((li_Flag222 - Convert.ToString(li_Flag2).Trim().Length), '0'));
                lsb_Cadena2A.Append(Convert.ToString(li_Flag2).Trim());
            }

            lsb_Cadena2.Append(lsb_Cadena2A);

            ls_bufferText = ls_RegistroFinal + lsb_Cadena.ToString() + lsb_Cadena2.ToString();

            // Length is cleared before Capacity because Capacity may not drop below Length; the
            // builders are reused for the price and would otherwise still hold the quantity
            // digits.
            lsb_Cadena.Length = 0;
            lsb_Cadena.Capacity = 0;

            lsb_Cadena2.Length = 0;
            lsb_Cadena2.Capacity = 0;

            lsb_Cadena2A.Length = 0;
            lsb_Cadena2A.Capacity = 0;

            // With two price decimals the multiplier is 100; FLAG1 of 0 gives 1, so the price
            // fraction is dropped.
            li_Flag11 = int.Parse("1" + "".PadRight(li_Flag22, '0'));

            lg_Conver = (long)(decimal.Truncate(precio));
            li_Flag2 = (int)(decimal.Truncate((precio - lg_Conver) * li_Flag11));

            // Same padding for the price. With width 10, two decimals and price 12.5: 10 - (2 + 2)
            // = 6 zeros, "12", "50", giving "0000001250". With FLAG1 of 1 and price 12.55 the
            // fraction truncates to 5 and the field is "0000000125".
            lsb_Cadena.Append("".PadLeft((li_Flag111 - (Convert.ToString(lg_Conver).Trim().Length + li_Flag22)), '0'));
            lsb_Cadena.Append(Convert.ToString(lg_Conver).Trim());

            // With no price decimals nothing is appended, so the whole field holds integer digits.
            if (li_Flag22 == 0)
            {
                lsb_Cadena2A.Append("");
            }
            else
            {
                if (li_Flag2 == 0)
                {
                    lsb_Cadena2A.Append("".PadRight(li_Flag22, '0'));
                }
                else
                {
                    lsb_Cadena2A.Append("".PadLeft((li_Flag22 - Convert.ToString(li_Flag2).Trim().Length), '0'));
                    lsb_Cadena2A.Append(Convert.ToString(li_Flag2).Trim());
                }
            }

            lsb_Cadena2.Append(lsb_Cadena2A);

            ls_lper = ls_RegistroTemp + lsb_Cadena.ToString() + lsb_Cadena2.ToString();

            ld_RegistroTotalText = (cantidad) * 1000;

            ls_RegistroTempText = ls_RegistroTempText + ld_RegistroTotalText;

            ls_RegistroFinalText = ls_RegistroFinalText + ld_RegistroTotalFinalText;

            // Padding to 37 and then cutting to 36 always sends exactly 36 characters: short
            // descriptions end in spaces, long ones are cut.
            descripcion = descripcion.Trim().PadRight(37, ' ');

            // The order on the wire is rate code, price, quantity, description; with default
            // settings a 2.5 × 12.5 item at rate "!" becomes "!" + "0000001250" + "00002500" + 36
            // description characters.
            lcadena = lcadena +
                      ls_lper +
                      ls_bufferText +
                      (descripcion.Length > 36 ?
                       descripcion.Substring(0, 36) :
                       descripcion);

            port_status = Mi_Enlace.SendCmd(lcadena);

            // A positive discount is sent as a percentage with two integer and two decimal digits:
            // 12.5 becomes "p-1250" and 12.345 truncates to "p-1234". A value of 100 or more
            // yields three integer digits.
            if (descuento > 0)
            {
                li_Porcient = (int)(decimal.Truncate(descuento));
                li_cte = (int)(decimal.Truncate((descuento - li_Porcient) * 100));

                ls_bufferText = string.Format("{0:00}", li_Porcient);
                ls_bufferText += string.Format("{0:00}", li_cte);

                descuento = descuento * 100;

                ls_RegistroDescuentoText = descuento.ToString();

                ls_RegistroDescuentoText = "0000" + ls_RegistroDescuentoText;

                lcadena = "p-";

                lcadena += ls_bufferText;
                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            // Returns the discount command's result when one was sent, otherwise the item
            // command's.
            return port_status;
        }

        /// <summary>
        /// Passes an empty footer, just as CierreFacturaParcial does, so both behave the same and
        /// neither prints the footer lines.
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
        /// Sends the net of discount and surcharge as one percentage command and, on request, two
        /// footer lines. Starting port_status at true makes a call with nothing to send report
        /// success.
        /// </summary>
        public override bool CierreFacturaParcialInterno(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo, string MensajeFooter)
        {
            int li_Porcient;
            int li_cte;

            string ls_bufferText = String.Empty;
            port_status = true;

            // Nothing is sent when both percentages are zero or negative.
            if (descuento > 0 || recargo > 0)
            {
                // Inside this branch "3" precedes the adjustment; its result is overwritten by the
                // next send.
                lcadena = "3";

                port_status = Mi_Enlace.SendCmd(lcadena);

                // Only the difference is sent: discount 10 and surcharge 2.5 give "p-0750",
                // surcharge 5 and discount 2 give "p+0300", and equal values fall to the else
                // branch and send "p-0000".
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

                li_Porcient = (int)(decimal.Truncate(recargo));
                li_cte = (int)(decimal.Truncate((recargo - li_Porcient) * 100));

                ls_bufferText = string.Format("{0:00}", li_Porcient);
                ls_bufferText += string.Format("{0:00}", li_cte);

                string ls_Registro_descuento = "0000";

                recargo = recargo * 100;

                ls_Registro_descuento = recargo.ToString();

                ls_Registro_descuento = "0000" + ls_Registro_descuento;

                lcadena = lcadena + ls_bufferText;

                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            //Pone mensaje en Factura Decreto de 3085
            if (MensajeFooter.Equals("DECRETO3085"))
            {
                // Only the exact text "DECRETO3085" adds these lines; a null footer would make
                // Equals throw.
                lcadena = "i00SE APLICARA REBAJA DEL I.V.A.";

                port_status = Mi_Enlace.SendCmd(lcadena);

                lcadena = "i01SEGUN DECRETO 3.085/G.0.41.239";

                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            // Returns the result of the last command sent, or true when none was sent.
            return port_status;
        }

        /// <summary>
        /// Converts each amount with decimal.ToString and hands the text to CierreFacturaFinalS,
        /// which parses it back with decimal.Parse under the same culture. formPago must not be
        /// null here. A FLAG1 entry keeps its decimal scale, so 3 works while 3.0 becomes "3.0" and
        /// makes Convert.ToInt32 throw.
        /// </summary>
        public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<string, decimal> formPago)
        {
            Dictionary<String, String> FormPago1 = new Dictionary<string, string>();

            foreach (var objeto in formPago)
                FormPago1.Add(objeto.Key, objeto.Value.ToString());

            return CierreFacturaFinalS(tipo, telef, direc, vendedor, turno, num_fac, caja, sucursal, cajero, totalItems, vuelto, totalPag, FormPago1);
        }

        /// <summary>
        /// Sends one "2" + code + amount command for each payment code 02, 05 and 09, in that
        /// order, then "101". Other dictionary keys are ignored apart from FLAG1. It returns 1
        /// when the printer accepts them all; otherwise it throws.
        /// </summary>
        private int CierreFacturaFinalS(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<string, string> formPago)
        {
            string ls_CanefectText = string.Empty;

            int li_Flag1 = 2;
            int li_Flag11 = 1;
            int li_Flag111 = 16;
            int li_Flag1111 = 0;
            int li_Flag2 = 2;
            long lg_Conver = 0;

            // Placeholder; each loop pass replaces it with 02, 05 or 09 before it is used.
            String ls_Forma = "01";
            String ls_Pre = "";

            System.Text.StringBuilder lsb_Cadena = new StringBuilder("");
            System.Text.StringBuilder lsb_Cadena2 = new StringBuilder("");
            System.Text.StringBuilder lsb_Cadena2A = new StringBuilder("");
            System.Text.StringBuilder lsb_Cadena3 = new StringBuilder("");

            // With a null dictionary no payment is sent, only the closing "101".
            if (formPago != null)
            {

                if (formPago.ContainsKey("FLAG1"))
                    li_Flag1 = Convert.ToInt32(formPago["FLAG1"].ToString());

                // FLAG1 of 3 gives a 17-digit amount with two decimals; any other value gives 12
                // digits with FLAG1 decimals, 2 by default.
                if (li_Flag1 == 3)
                {
                    li_Flag111 = 17;
                    li_Flag2 = 2;
                    ls_Pre = "";
                }
                else
                {
                    li_Flag111 = 12;
                    li_Flag2 = li_Flag1;
                    ls_Pre = "";
                }
                // Default multiplier 100; FLAG1 of 0 gives 1 and drops the fraction.
                li_Flag11 = int.Parse("1" + "".PadRight(li_Flag2, '0'));

                /* 
                efectivo 02 
                cheque 05 
                tarjeta 09    */
                for (int i = 0; i < 3; i++)
                {
                    //recorre las formas de pago 02, 05 y 09.
                    switch (i)
                    {
                        case 0:
                            ls_Forma = "02";
                            break;

                        case 1:
                            ls_Forma = "05";
                            break;

                        case 2:
                            ls_Forma = "09";
                            break;
                    }

                    // A payment is sent only when its key exists, its text is not null and it
                    // parses to more than zero; text that does not parse as a decimal throws
                    // FormatException.
                    if (formPago.ContainsKey(ls_Forma) && formPago[ls_Forma] != null && Decimal.Parse(formPago[ls_Forma]) > 0)
                    {
                        lg_Conver = (long)(decimal.Truncate(decimal.Parse(formPago[ls_Forma])));

                        li_Flag1111 = (int)(decimal.Truncate((decimal.Parse(formPago[ls_Forma]) - lg_Conver) * li_Flag11));

                        // With the default 12 digits and an amount of 150.75: 12 - (3 + 2) = 7
                        // zeros, "150", "75", so cash goes out as "2" + "02" + "000000015075".
                        lsb_Cadena.Append("".PadLeft((li_Flag111 - (Convert.ToString(lg_Conver).Trim().Length + li_Flag2)), '0'));
                        lsb_Cadena.Append(Convert.ToString(lg_Conver).Trim());

                        if (li_Flag2 == 0)
                        {
                            lsb_Cadena2A.Append("");
                        }
                        else
                        {
                            if (li_Flag1111 == 0)
                            {
                                lsb_Cadena2A.Append("".PadRight(li_Flag2, '0'));
                            }
                            else
                            {
                                lsb_Cadena2A.Append("".PadLeft((li_Flag2 - Convert.ToString(li_Flag1111).Trim().Length), '0'));
                                lsb_Cadena2A.Append(Convert.ToString(li_Flag1111).Trim());
                            }
                        }

                        lsb_Cadena2.Append(lsb_Cadena2A);
                        lsb_Cadena3.Append(ls_Pre).Append(lsb_Cadena).Append(lsb_Cadena2);

                        // A rejected payment throws at once, so later payment codes and the
                        // closing command are not sent.
                        port_status = Mi_Enlace.SendCmd("2" + ls_Forma + lsb_Cadena3);
                        if (!port_status)
                            throw new Exception(ObtenerError());
                    }

                    // All four builders are cleared on every pass, sent or not, because each is
                    // appended to; Length goes to zero before Capacity, which cannot be set below
                    // Length.
                    lsb_Cadena.Length = 0; lsb_Cadena.Capacity = 0;
                    lsb_Cadena2.Length = 0; lsb_Cadena2.Capacity = 0;
                    lsb_Cadena2A.Length = 0; lsb_Cadena2A.Capacity = 0;
                    lsb_Cadena3.Length = 0; lsb_Cadena3.Capacity = 0;

                }

            }

            // The closing command is sent even when no payment qualified.
            port_status = Mi_Enlace.SendCmd("101");
            if (!port_status)
                throw new Exception(ObtenerError());

            // Success is reported as 1; failures surface only as exceptions.
            return 1;
        }

        /// <summary>
        /// Sends "3" and then "101"; only the "101" result is checked, and a rejection throws with
        /// the printer's status text. The arguments are not used.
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
        /// Returns an empty string for any input; the argument is not read.
        /// </summary>
        public string quita(string cadena)
        {
            return string.Empty;
        }

        /// <summary>
        /// Sends a fixed command with the layout of a payment from CierreFacturaFinalS ("2", a
        /// two-digit code, twelve digits) and returns the result as "True" or "False".
        /// </summary>
        public override string Modelo2()
        {
            lcadena = "201000000003000";
            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status.ToString();
        }

        /// <summary>
        /// Opens a return header after reopening the link. A client name over 30 characters is
        /// split: the first 30 characters go on the iS* line and the rest on i01, and the later
        /// line numbers move down by one. An address over 34 characters has everything from
        /// character 34 on repeated on the next line, and the later line numbers move down by one.
        /// </summary>
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol)
        {
            // The link is reopened as in EncabezadoFactura, but with no try/catch and no final
            // check: failures show only in the returned port_status of the last command, or as
            // exceptions from the link or Substring.
            Mi_Enlace.CloseFpctrl();
            Mi_Enlace.OpenFpctrl(PuertoImpresora);

            if (!direccion.ToLower().Contains("<custom>"))
            {
                // Star-marked lines (iS*, iR*, iI*, iF*, iD*) carry client, RIF, serial, invoice
                // number and date; numbered lines carry the rest in order. Serial, invoice number
                // and return number are trimmed, client and RIF are not.
                if (cliente.Length > 30)
                {
                    lcadena = "iS*" + cliente.Substring(0, 30);
                    port_status = Mi_Enlace.SendCmd(lcadena);

                    // The substring from index 30 to the end holds the remaining characters, so a
                    // 45-character name prints 30 on iS* and 15 on i01.
                    lcadena = "i01" + cliente.Substring(30, (cliente.Length - 30));
                    port_status = Mi_Enlace.SendCmd(lcadena);

                    lcadena = "iR*" + rif;
                    port_status = Mi_Enlace.SendCmd(lcadena);


                    lcadena = "i02Dirc: " + direccion;               
                    port_status = Mi_Enlace.SendCmd(lcadena);
                
                    if (direccion.Length > 34)
                    {
                        lcadena = "i03" + direccion.Substring(34, (direccion.Length - 34));
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "i04Tlf: " + telefono;
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "iI*" + serial.Trim();
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "iF*" + Nfact_profit.Trim();
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "i05Dev: " + Ndevol.Trim();
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        // fechafact needs at least 10 characters or Substring throws; a space is
                        // inserted after the tenth, so "ABCDEFGHIJKLMN" goes out as "ABCDEFGHIJ
                        // KLMN".
                        lcadena = "iD*" + fechafact.Substring(0, 10) + " " + fechafact.Substring(10, (fechafact.Length - 10));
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

                        lcadena = "iD*" + fechafact.Substring(0, 10) + " " + fechafact.Substring(10, (fechafact.Length - 10));
                        port_status = Mi_Enlace.SendCmd(lcadena);
                    }
                }
                else
                {
                    // A name of 30 characters or fewer goes whole on iS*, so the address takes i01
                    // and the numbering starts one lower.
                    lcadena = "iS*" + cliente;
                    port_status = Mi_Enlace.SendCmd(lcadena);

                    lcadena = "iR*" + rif;
                    port_status = Mi_Enlace.SendCmd(lcadena);


                    lcadena = "i01Dirc: " + direccion;
                    port_status = Mi_Enlace.SendCmd(lcadena);                

                    if (direccion.Length > 34)
                    {
                        lcadena = "i02" + direccion.Substring(34, (direccion.Length - 34));
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "i03Tlf: " + telefono;
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "iI*" + serial.Trim();
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "iF*" + Nfact_profit.Trim();
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "i04Dev: " + Ndevol.Trim();
                        port_status = Mi_Enlace.SendCmd(lcadena);

                        lcadena = "iD*" + fechafact.Substring(0, 10) + " " + fechafact.Substring(10, (fechafact.Length - 10));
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

                        lcadena = "iD*" + fechafact.Substring(0, 10) + " " + fechafact.Substring(10, (fechafact.Length - 10));
                        port_status = Mi_Enlace.SendCmd(lcadena);
                    }
                }
            }
            else
            {
                // Custom XML lines are taken from I100, or from I101 when I100 is empty: the first
                // is sent as the client ("iS*"), the third as the RIF ("iR*"), and the others
                // numbered by their own count: i01, i02 and so on.
                XDocument documento = XDocument.Parse(direccion);
                int i = 1;
                int j = 1;
                IEnumerable<XElement> datosI = documento.Element("custom").Descendants("I100").Descendants("linea");
                if (datosI.Count() == 0)
                    datosI = documento.Element("custom").Descendants("I101").Descendants("linea");
                foreach (XElement dato in datosI)
                {
                    // With four lines A, B, C and D this sends iS*A, i01B, iR*C and i02D, because
                    // j counts only the numbered lines.
                    if (i == 1)
                        lcadena = "iS*" + dato.Value;
                    else if (i == 3)
                        lcadena = "iR*" + dato.Value;
                    else
                    {
                        lcadena = "i" + j.ToString("0#") + dato.Value;
                        j++;
                    }
                    port_status = Mi_Enlace.SendCmd(lcadena);
                    i++;
                }

            }
            // When the custom path found no lines, the returned value is whatever port_status held
            // before the call.
            return port_status;
        }

        /// <summary>
        /// This overload sends nothing and reports success.
        /// </summary>
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit,
                                        string fechafact, string serial, string Ndevol, string tipo, string ncf, string ncf_afec, string exonerado, string Nfac_afec)
        {
            return true;
        }

        /// <summary>
        /// Encodes a return item exactly as RenglonesFactura encodes a sale item (rate code, price,
        /// quantity, 36-character description, optional p- discount), but with rate codes d0 to d3.
        /// </summary>
        public override bool RenglonesDevolucion(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, Dictionary<string, string> ComandoAux)
        {
            string ls_RegistroTempText = "00000000";
            string ls_RegistroFinalText = "0000000000";
            decimal ld_RegistroTotalText = 0;
            double ld_RegistroTotalFinalText = 0;
            string ls_RegistroDescuentoText = "0000";

            int li_Porcient;
            int li_cte;
            string ls_bufferText = String.Empty;
            String ls_lper = String.Empty;


            decimal ld_tasa;

            int li_Flag1 = 2;
            int li_Flag11 = 1;
            int li_Flag111 = 10;
            int li_Flag1111 = 8;
            int li_Flag2 = 0;
            int li_Flag22 = 2;
            int li_Flag222;
            long lg_Conver = 0;
            String ls_RegistroTemp = "";
            String ls_RegistroFinal = "";


            System.Text.StringBuilder lsb_Cadena = new StringBuilder("");
            System.Text.StringBuilder lsb_Cadena2 = new StringBuilder("");
            System.Text.StringBuilder lsb_Cadena2A = new StringBuilder("");

            // A non-empty ComandoAux sets the prefix from TASA, defaulting to "d0", and reads
            // FLAG1 as in RenglonesFactura.
            if (ComandoAux.Count > 0)
            {
                if (ComandoAux.ContainsKey("TASA"))
                    lcadena = ComandoAux["TASA"].ToString();
                else
                    lcadena = "d0";

                if (ComandoAux.ContainsKey("FLAG1"))
                    li_Flag1 = Convert.ToInt32(ComandoAux["FLAG1"].ToString());
            }
            else
            {
                // Numeric rates map by value, so 16 and 16.0 both equal 16 and give "d1"; 12 also
                // gives "d1", 8 gives "d2", 22 gives "d3" and every other number "d0".
                if (decimal.TryParse(tasa, out ld_tasa))
                {
                    if (ld_tasa == 12 || ld_tasa == 16)
                        lcadena = "d1";
                    else if (ld_tasa == 8)
                        lcadena = "d2";
                    else if (ld_tasa == 22)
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
                    // Text that is neither a number nor d1, d2 or d3 falls back to "d0".
                    lcadena = "d0";
                }
            }

            // From here the quantity and price fields are built as in RenglonesFactura: with
            // default settings quantity 2.5 becomes "00002500" and price 12.5 "0000001250", and an
            // oversized integer part makes PadLeft throw.
            li_Flag222 = 3;

            if (li_Flag1 == 3)
            {
                li_Flag111 = 16;
                li_Flag1111 = 17;
                li_Flag22 = 2;
                ls_RegistroTemp = "";
                ls_RegistroFinal = "";
            }
            else
            {
                li_Flag111 = 10;
                li_Flag1111 = 8;
                li_Flag22 = li_Flag1;
                ls_RegistroTemp = "";
                ls_RegistroFinal = "";
            }

            li_Flag11 = int.Parse("1" + "".PadRight(li_Flag222, '0'));

            lg_Conver = (long)(decimal.Truncate(cantidad));
            li_Flag2 = (int)(decimal.Truncate((cantidad - lg_Conver) * li_Flag11));

            lsb_Cadena.Append("".PadLeft((li_Flag1111 - (Convert.ToString(lg_Conver).Trim().Length + li_Flag222)), '0'));
            lsb_Cadena.Append(Convert.ToString(lg_Conver).Trim());

            if (li_Flag2 == 0)
            {
                lsb_Cadena2A.Append("".PadRight(li_Flag222, '0'));
            }
            else
            {
                lsb_Cadena2A.Append("".PadLeft((li_Flag222 - Convert.ToString(li_Flag2).Trim().Length), '0'));
                lsb_Cadena2A.Append(Convert.ToString(li_Flag2).Trim());
            }

            lsb_Cadena2.Append(lsb_Cadena2A);

            ls_bufferText = ls_RegistroFinal + lsb_Cadena.ToString() + lsb_Cadena2.ToString();

            // Cleared Length-first so the builders can be reused for the price field.
            lsb_Cadena.Length = 0;
            lsb_Cadena.Capacity = 0;

            lsb_Cadena2.Length = 0;
            lsb_Cadena2.Capacity = 0;

            lsb_Cadena2A.Length = 0;
            lsb_Cadena2A.Capacity = 0;

            li_Flag11 = int.Parse("1" + "".PadRight(li_Flag22, '0'));

            lg_Conver = (long)(decimal.Truncate(precio));
            li_Flag2 = (int)(decimal.Truncate((precio - lg_Conver) * li_Flag11));

            lsb_Cadena.Append("".PadLeft((li_Flag111 - (Convert.ToString(lg_Conver).Trim().Length + li_Flag22)), '0'));
            lsb_Cadena.Append(Convert.ToString(lg_Conver).Trim());

            if (li_Flag22 == 0)
            {
                lsb_Cadena2A.Append("");
            }
            else
            {
                if (li_Flag2 == 0)
                {
                    lsb_Cadena2A.Append("".PadRight(li_Flag22, '0'));
                }
                else
                {
                    lsb_Cadena2A.Append("".PadLeft((li_Flag22 - Convert.ToString(li_Flag2).Trim().Length), '0'));
                    lsb_Cadena2A.Append(Convert.ToString(li_Flag2).Trim());
                }
            }

            lsb_Cadena2.Append(lsb_Cadena2A);

            ls_lper = ls_RegistroTemp + lsb_Cadena.ToString() + lsb_Cadena2.ToString();

            ld_RegistroTotalText = (cantidad) * 1000;

            ls_RegistroTempText = ls_RegistroTempText + ld_RegistroTotalText;

            ls_RegistroFinalText = ls_RegistroFinalText + ld_RegistroTotalFinalText;

            // Pad-then-cut sends exactly 36 description characters.
            descripcion = descripcion.Trim().PadRight(37, ' ');

            lcadena = lcadena +
                      ls_lper +
                      ls_bufferText +
                      (descripcion.Length > 36 ?
                            descripcion.Substring(0, 36) :
                            descripcion);


            port_status = Mi_Enlace.SendCmd(lcadena);

            // A discount of 12.5 becomes "p-1250"; when it is sent, only its result is returned.
            if (descuento > 0)
            {
                li_Porcient = (int)(decimal.Truncate(descuento));
                li_cte = (int)(decimal.Truncate((descuento - li_Porcient) * 100));

                ls_bufferText = string.Format("{0:00}", li_Porcient);
                ls_bufferText += string.Format("{0:00}", li_cte);

                descuento = descuento * 100;

                ls_RegistroDescuentoText = descuento.ToString();

                ls_RegistroDescuentoText = "0000" + ls_RegistroDescuentoText;

                lcadena = "p-";

                lcadena += ls_bufferText;
                port_status = Mi_Enlace.SendCmd(lcadena);
            }


            return port_status;
        }

        /// <summary>
        /// Sends one return item with fixed field widths that ignore FLAG1. tasa must parse as a
        /// decimal or Convert.ToDecimal throws, so codes such as "d1" are not accepted here.
        /// </summary>
        public override bool DevuelveRenglon(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento)
        {
            string ls_RegistroTempText = "00000000";
            string ls_RegistroFinalText = "0000000000";
            decimal ld_RegistroTotalText = 0;
            double ld_RegistroTotalFinalText = 0;
            string ls_RegistroDescuentoText = "0000";

            string ls_bufferText = String.Empty;
            String ls_lper = String.Empty;

            ls_lper = String.Empty;
            // Clearing lcadena matters for the fallback rate below, which appends to it instead of
            // assigning.
            lcadena = String.Empty;

            decimal ld_tasa = Convert.ToDecimal(tasa);

            #region Manejo de impuestos
            //Coloca el codigo de tasas dependiendo de la impresora que se desea usar

            if (ld_tasa == 12 || ld_tasa == 16)
                lcadena = "¡";
            else if (ld_tasa == 8)
                lcadena = "¢";
            else if (ld_tasa == 22)
                lcadena = "£";
            else                // cTipoTab(EXENTO)='A' (Caracteres en probador fiscal) y V 160 (caracter en SRP812). ojo en la FP210 es "4" ojo
                lcadena = lcadena + (char)Convert.ToInt32("A0", 16);
            #endregion
            
            // A negative quantity is sent as its absolute value; the price is not changed.
            if (cantidad < 0)
               cantidad = cantidad * -1;

            int entero, cte;

            entero = (int)(decimal.Truncate(cantidad));
            // Three truncated decimals: 2.5 gives "00002" + "500". Unlike RenglonesFactura a
            // longer integer just widens the field, since a custom numeric format never cuts
            // digits: 123456.5 gives "123456500". A value beyond the int range makes the cast
            // throw OverflowException.
            cte = (int)(decimal.Truncate((cantidad - entero) * 1000));

            ls_bufferText = string.Format("{0:00000}", entero);
            ls_bufferText = ls_bufferText + string.Format("{0:000}", cte);

            #region Precio

            entero = (int)(decimal.Truncate(precio));
            // Two truncated decimals: 12.5 gives "0000001250" and 12.999 gives "0000001299".
            cte = (int)(decimal.Truncate((precio - entero) * 100));

            ls_lper = string.Format("{0:00000000}", entero);
            ls_lper = ls_lper + string.Format("{0:00}", cte); //Entero convertido en decimal
            #endregion

            ld_RegistroTotalText = (cantidad) * 1000;

            ls_RegistroTempText = ls_RegistroTempText + ld_RegistroTotalText;

            ls_RegistroFinalText = ls_RegistroFinalText + ld_RegistroTotalFinalText;


            descripcion = descripcion.Trim().PadRight(37, ' ');

            // Sent as rate code, price, quantity and description; descuento and codigo play no
            // part in the command.
            lcadena = lcadena +
                      ls_lper +
                      ls_bufferText +
                      (descripcion.Length > 36 ?
                            descripcion.Substring(0, 36) :
                            descripcion);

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
        /// Opens the non-fiscal document by sending "800" with a fixed title, the same prefix
        /// RenglonDocumentoNOFiscal puts on each body line.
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

        /// <summary>
        /// The caller's final line gets the prefix "810" instead of "800".
        /// </summary>
        public override bool CierreDocumentoNOFiscal(string linea)
        {
            lcadena = "810" + linea;
            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status;
        }

        /// <summary>
        /// The status report S1 is written to nombre.txt in the working directory, and each reader
        /// below takes a fixed slice of its first line. The offsets apply
        /// after every "S" is removed.
        /// </summary>
        public override string UltimoZ()
        {
            // The file is rewritten on each call, and UltimaFactura, UltimaNC and SerialImpre use
            // the same path in the working directory.
            port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            if (!port_status)
                throw new Exception(ObtenerError());
            System.IO.StreamReader l_Lectura = new System.IO.StreamReader("nombre.txt");
            string line = null;
            // An empty file makes ReadLine return null and this line throw; a line shorter than 80
            // characters after the removal makes Substring throw.
            line = l_Lectura.ReadLine().Replace("S", "");
            l_Lectura.Close();

            return line.Substring(76, 4);
        }

        public override string UltimaFactura()
        {
            port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            if (!port_status)
                throw new Exception(ObtenerError());
            System.IO.StreamReader l_Lectura = new System.IO.StreamReader("nombre.txt");
            string line = null;
            line = l_Lectura.ReadLine().Replace("S", "");
            l_Lectura.Close();
            // Eight characters from index 20, counted after the S characters are removed.
            return line.Substring(20, 8);
        }

        public override string UltimaNC()
        {
            port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            if (!port_status)
                throw new Exception(ObtenerError());
            System.IO.StreamReader l_Lectura = new System.IO.StreamReader("nombre.txt");
            string line = null;
            line = l_Lectura.ReadLine();
            l_Lectura.Close();
            // Here the slice is taken from the raw line at index 46 and S is removed only inside
            // it, so this offset counts any S characters and the result can be shorter than 8.
            return line.Substring(46, 8).Replace("S", "");
        }

        public override string SerialImpre()
        {
            port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
            if (!port_status)
                throw new Exception(ObtenerError());
            System.IO.StreamReader l_Lectura = new System.IO.StreamReader("nombre.txt");
            string line = null;
            line = l_Lectura.ReadLine().Replace("S", "");
            l_Lectura.Close();

            // Ten characters from index 91 of the S-free line, which must be at least 101
            // characters long.
            return line.Substring(91, 10);
        }

        /// <summary>
        /// Reopens the link and asks the printer whether it responds; only ArgumentNullException
        /// and ObjectDisposedException become false, and any other exception reaches the caller.
        /// </summary>
        public override bool ProbarConexion()
        {
            try
            {
                Mi_Enlace.CloseFpctrl();
                Mi_Enlace.OpenFpctrl(PuertoImpresora);
                return Mi_Enlace.CheckFprinter();
            }
            catch (ArgumentNullException){
                return false;
            }
            catch (ObjectDisposedException){
                return false;
            }
        }

        /// <summary>
        /// Returns the first iLongitud characters, so ("ABC", 2) gives "AB". A length above the
        /// string's gives an empty string rather than the whole string, zero or a negative length
        /// also gives empty because the loop does not run, and a null sCadena throws.
        /// </summary>
        public string FuncionLeft(string sCadena, int iLongitud)
        {
            string sCar = string.Empty;
            //'Si la longitud pedida excede la de la cadena se retorna una cadena vacia
            if (iLongitud > sCadena.Length)
            {
                return string.Empty;
            }
            else
            {
                //'Realizamos un Loop desde el caracter i = 0 hasta la longitud que hemos especificado y concatenamos el caracter correspondiente.
                for (int i = 0; i < iLongitud; i++)
                {
                    //'aqui vamos concatenando y aumentando el valor de la variable i
                    sCar += sCadena[i].ToString();
                }
                //'cuando el loop han terminado retornamos toda la
                //'subcadena obtenida en dicho loop.
                return sCar;
            }
        }

        public override bool PermiteRecargoGlobal()
        {
            return true;
        }

        /// <summary>
        /// Sends no command and reports success.
        /// </summary>
        public override bool AbrirGaveta()
        {
            return true;
        }

        /// <summary>
        /// Returns true whatever the printer answers; the outcome is kept only in port_status.
        /// </summary>
        public override bool RenglonesComentario(string linea)
        {
            port_status = Mi_Enlace.SendCmd("@" + linea);

            return true;
        }

        public override bool ManejaComentario()
        {
            return true;
        }

        public override void imprimeComentarioFinal(string comentario, string vendedor, string turno, string num_fac, string caja, string sucursal, string supervisor, string items)
        {
            throw new NotImplementedException();
        }

        public override bool ManejaComentarioFinal()
        {
            return false;
        }

        /// <summary>
        /// Nets discount and surcharge like CierreFacturaParcialInterno but prints no footer.
        /// port_status is not reset here, so with both values zero nothing is sent and the previous
        /// call's result is returned.
        /// </summary>
        public override bool CierreDevolucionParcial(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo)
        {
            int li_Porcient;
            int li_cte;

            string ls_bufferText = String.Empty;
            if (descuento > 0 || recargo > 0)
            {
                lcadena = "3";

                port_status = Mi_Enlace.SendCmd(lcadena);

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

                // Discount 3 with no surcharge sends "p-0300".
                li_Porcient = (int)(decimal.Truncate(recargo));
                li_cte = (int)(decimal.Truncate((recargo - li_Porcient) * 100));

                ls_bufferText = string.Format("{0:00}", li_Porcient);
                ls_bufferText += string.Format("{0:00}", li_cte);

                string ls_Registro_descuento = "0000";

                recargo = recargo * 100;

                ls_Registro_descuento = recargo.ToString();

                ls_Registro_descuento = "0000" + ls_Registro_descuento;

                lcadena = lcadena + ls_bufferText;

                port_status = Mi_Enlace.SendCmd(lcadena);
            }

            return port_status;
        }

        /// <summary>
        /// Obtiene el estado y el error.
        /// </summary>
        /// <returns>La interpretación del Estado y Error</returns>
        private string ObtenerError()
        {
            // Lookup tables from state and error codes to Spanish text; a code not listed leaves
            // its message null, which concatenates as empty text.
            Dictionary<string, string> dictEstado = new Dictionary<string, string>{
                    {"00","Status Desconocido"},
                    {"01","En Modo Prueba y en Espera"},
                    {"02","En Modo Prueba y Emisión de Documentos Fiscales"},
                    {"03","En Modo Prueba y Emisión de Documentos No Fiscales"},
                    {"04","En Modo Fiscal y en Espera"},
                    {"05","En Modo Fiscal y Emisión de Documentos Fiscales"},
                    {"06","En Modo Fiscal y Emisión de Documentos No Fiscales"},
                    {"07","En Modo Fiscal y Cercana Carga Completa De La Memoria Fiscal Y en Espera"},
                    {"08","En Modo Fiscal y Cercana Carga Completa De La Memoria Fiscal Y en Emisión de Documentos Fiscales"},
                    {"09","En Modo Fiscal y Cercana Carga Completa De La Memoria Fiscal Y en Emisión de Documentos No Fiscales"},
                    {"10","En Modo Fiscal y Carga Completa De La Memoria Fiscal Y en Espera"},
                    {"11","En Modo Fiscal y Carga Completa De La Memoria Fiscal Y en Emisión de Documentos Fiscales"},
                    {"12","En Modo Fiscal y Carga Completa De La Memoria Fiscal Y en Emisión de Documentos No Fiscales"}};

            Dictionary<string, string> dictError = new Dictionary<string, string>{
                            {"00","No hay Error"},
                            {"01","Fin en la Entrega de papel"},
                            {"02","Error de índole Mecánico en la entrega de Papel"},
                            {"03","Fin en la Entrega de papel y Error Mecánico"},
                            {"80","Comando Invalido / Valor Invalido"},
                            {"84","Tasa Invalida"},
                            {"88","No hay Asignadas Directivas"},
                            {"92","Comando Invalido"},
                            {"96","Error Fiscal"},
                            {"100","Error de la Memoria Fiscal"},
                            {"108","Memoria Fiscal llena"},
                            {"112","Buffer Completo (Debe enviar el Comando de Reinicio)"},
                            {"128","Error en la Comunicación"},
                            {"137","No Hay Respuesta"},
                            {"144","Error LRC"},
                            {"145","Error Interno API"},
                            {"153","Error en la Apertura del Archivo"}};


            // Status is read first so the text describes the printer now. After trimming,
            // characters 0 to 1 are the state code and characters 2 to 6, trimmed, the error code;
            // the status must be at least 7 characters or Substring throws.
            Mi_Enlace.ReadFpStatus();
            string l_error = Mi_Enlace.Status_Error.Trim();
            string codEstado = l_error.Substring(0, 2);
            string codError = l_error.Substring(2, 5).Trim();
            string mensEstado = string.Empty;
            dictEstado.TryGetValue(codEstado, out mensEstado);

            string mensError = string.Empty;
            dictError.TryGetValue(codError, out mensError);

            return "Estado: " + codEstado + ".  " + mensEstado + ".  Error: " + codError + ".   " + mensError;
        }

        /// <summary>
        /// Throws ErrorStatusException with the matching text when the printer reports a listed
        /// error, otherwise returns true; "00" is not in this table, so a status with no error
        /// passes.
        /// </summary>
        public override bool ErrorEstatus()
        {
            Dictionary<string, string> dictError = new Dictionary<string, string>
                                                        {
                                                            {"01","Fin en la Entrega de papel"},
                                                            {"02","Error de índole Mecánico en la entrega de Papel"},
                                                            {"03","Fin en la Entrega de papel y Error Mecánico"},
                                                            {"80","Comando Invalido / Valor Invalido"},
                                                            {"84","Tasa Invalida"},
                                                            {"88","No hay Asignadas Directivas"},
                                                            {"92","Comando Invalido"},
                                                            {"96","Error Fiscal"},
                                                            {"100","Error de la Memoria Fiscal"},
                                                            {"108","Memoria Fiscal llena"},
                                                            {"112","Buffer Completo (Debe enviar el Comando de Reinicio)"},
                                                            {"128","Error en la Comunicación"},
                                                            {"137","No Hay Respuesta"},
                                                            {"144","Error LRC"},
                                                            {"145","Error Interno API"},
                                                            {"153","Error en la Apertura del Archivo"}};


            Mi_Enlace.ReadFpStatus();
            // Unlike ObtenerError, the code here is the third element after splitting on single
            // spaces; repeated spaces create empty elements that shift the index, and fewer than
            // three elements make the index throw.
            if (dictError.Keys.Count(a => a == Mi_Enlace.Status_Error.Split(' ')[2]) > 0)
                throw new ErrorStatusException(dictError[Mi_Enlace.Status_Error.Split(' ')[2]]);

            return true;
        }

        public override short TipoComentarioRenglon()
        {
            return 1;
        }

        /// <summary>
        /// Drops the first character and keeps the next seven, so the input needs at least 8
        /// characters: "01234567" sends "RF12345671234567", the number twice in a row.
        /// </summary>
        public override bool ReimprimirFactura(string sNumeroFiscal)
        {
            sNumeroFiscal = sNumeroFiscal.Substring(1, 7);

            lcadena = "RF" + sNumeroFiscal + sNumeroFiscal;
            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status;
        }

        /// <summary>
        /// Same as ReimprimirFactura but with the prefix "RC".
        /// </summary>
        public override bool ReimprimirNotaDeCredito(string sNumeroFiscal)
        {
            sNumeroFiscal = sNumeroFiscal.Substring(1, 7);

            lcadena = "RC" + sNumeroFiscal + sNumeroFiscal;
            port_status = Mi_Enlace.SendCmd(lcadena);

            return port_status;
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
        /// Matches the three quantity decimals the item encoders write and the 1000 multiplier in
        /// DevuelveRenglon.
        /// </summary>
        public override int DecimalesCantidad()
        {
            return 3;
        }

        public override string ModoImpre()
        {
            throw new NotImplementedException();
        }

        public override String TotalFactEnCurso()
        {
            // Sin Funcionalidad para la HKA
            return "";
        }
 
    }
}
