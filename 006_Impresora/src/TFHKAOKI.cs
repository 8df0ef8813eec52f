/*
 * Drives a fiscal printer through a single Tfhka link by building text commands and sending each
 * one with SendCmd. A receipt is built in order: a header of numbered "i" lines, then item lines,
 * then an optional net discount or surcharge after a "3" command, then payment commands and a
 * closing "101". Header lines come either from fixed fields or from a <custom> XML block. Item,
 * price, quantity and payment values are written as zero-padded digit fields whose widths depend
 * on a FLAG1 value. The static link is shared by every instance. The public lcadena and
 * port_status fields are overwritten by each command. Status queries upload an "S1" report into
 * nombre.txt and cut fixed character ranges from its first line.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using TFHKADIR;
using System.Windows;
using System.Threading;
using System.IO;

namespace Impresora
{
    /// <summary>
    /// Printer for the model "TFHKVENOKI" under the Impresora contract. Every command goes through
    /// the static Mi_Enlace, so calls on different instances act on the same link.
    /// </summary>
    public class TFHKAOKI : Impresora
          {
              /// <summary>
              /// Backing field for PuertoImpresora. The header methods and ProbarConexion reopen
              /// the link on this port.
              /// </summary>
              private string puertoImpresora;
              /// <summary>
              /// Holds the last command string built. It is public and overwritten by nearly every
              /// method.
              /// </summary>
              public string lcadena;
              /// <summary>
              /// Holds the result of the last SendCmd. Methods that send several commands usually
              /// overwrite it at each send, so their return value reflects only the final command.
              /// </summary>
              public bool port_status;
              /// <summary>
              /// Static, so constructing any instance replaces the link used by all existing
              /// instances.
              /// </summary>
              public static Tfhka Mi_Enlace;

              /// <summary>
              /// The parameterless constructor uses port "COM1".
              /// </summary>
              public TFHKAOKI() : this ("COM1")
              {
                  
              }


              /// <summary>
              /// Stores the port and creates a new Tfhka for it. The link is explicitly opened with
              /// OpenFpctrl only in the header methods and ProbarConexion.
              /// </summary>
              public TFHKAOKI(string Puerto)
              {

                  PuertoImpresora = Puerto;

                  Mi_Enlace = new TFHKADIR.Tfhka(Puerto);

              }


              #region "Propiedades"

              /// <summary>
              /// Setting this does not touch Mi_Enlace by itself. The new port takes effect at the
              /// next CloseFpctrl/OpenFpctrl pair in a header method or ProbarConexion.
              /// </summary>
              public string PuertoImpresora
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

              #endregion


              #region "Metodos"

              /// <summary>
              /// Always throws NotImplementedException.
              /// </summary>
              public override string[] MensajeError()
              {
                  throw new NotImplementedException("mensajeError");
              }

              public override string Modelo()
              {
                  return "TFHKVENOKI";
              }

              /// <summary>
              /// Starts an invoice. It reopens the link, then sends header lines "i01", "i02" and
              /// so on, either from the fields or from a &lt;custom&gt; XML block passed in
              /// direccion. It returns only the status of the last line sent.
              /// </summary>
              public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit)
              {
                  // Closing and then reopening with this instance's PuertoImpresora points the
                  // shared link at this port, even if Mi_Enlace was created for another one.
                  Mi_Enlace.CloseFpctrl();
                  Mi_Enlace.OpenFpctrl(PuertoImpresora);


                  // A case-insensitive substring test switches to XML mode, so any address text
                  // containing "<custom>" is parsed as XML. A null direccion throws here.
                  if (!direccion.ToLower().Contains("<custom>".ToLower()))
                {
                    // Names over 30 characters are split over two lines: i01 carries "Cliente: "
                    // plus the first 30 characters, and i02 carries the rest. The following lines
                    // then shift by one, giving six lines instead of five. For a 45-character
                    // name, i02 holds the last 15 characters.
                    if (cliente.Length > 30)
                      {

                        lcadena = "i01Cliente: " + cliente.Substring(0,30);
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        lcadena = "i02"+cliente.Substring(30, cliente.Length-30);
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        lcadena = "i03C.I./R.I.F. : " + rif;
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        lcadena = "i04Dirc: " + direccion;
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        lcadena = "i05Tlf: " + telefono;
                        port_status = Mi_Enlace.SendCmd(lcadena);
                        //Para la OKI
                        lcadena = "i06Numero: " + Nfact_profit;
                        port_status = Mi_Enlace.SendCmd(lcadena);
                    }
                    else
                      {
                          lcadena = "i01Cliente: " + cliente;
                          port_status = Mi_Enlace.SendCmd(lcadena);
                          lcadena = "i02C.I./R.I.F. : " + rif;
                          port_status = Mi_Enlace.SendCmd(lcadena);
                          lcadena = "i03Dirc: " + direccion;
                          port_status = Mi_Enlace.SendCmd(lcadena);
                          lcadena = "i04Tlf: " + telefono;
                          port_status = Mi_Enlace.SendCmd(lcadena);
                          //Para la OKI
                          lcadena = "i05Numero: " + Nfact_profit;
                          port_status = Mi_Enlace.SendCmd(lcadena);

                      }
                      
                  
                  }
                  else
                  {
                        // XML mode. Every "linea" element under I102 is printed, or under I103
                        // when I102 has none. XElement.Element returns null when no "custom" root
                        // exists, so calling Descendants on it then throws.
                        XDocument xml = XDocument.Parse(direccion);
                        int ncont = 1;
                        // Descendants searches all depths, so "linea" elements nested anywhere
                        // under I102 are included.
                        var lineas = xml.Element("custom").Descendants("I102").Descendants("linea");

                        if (lineas.Count() == 0)
                            lineas = xml.Element("custom").Descendants("I103").Descendants("linea");

                        foreach (var Lin in lineas)
                        {
                            // The "0#" format numbers lines from 01: 1 gives "01", 12 gives "12",
                            // and 100 gives "100".
                            lcadena = "i" + ncont.ToString("0#") + Lin.Value;
                            port_status = Mi_Enlace.SendCmd(lcadena);
                            ncont++;
                        }
                  }
                  // When the XML holds no lines, nothing is sent and the previous port_status is
                  // returned.
                  return port_status;
              }


              /// <summary>
              /// This overload sends nothing and always returns true.
              /// </summary>
              public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string tipo, string ncf, string exonerado)
              {
                  return true;
              }

                  
              /// <summary>
              /// Sends "I0Z", then blocks the calling thread for 40 seconds before returning the
              /// send result.
              /// </summary>
              public override bool ReporteZ()
              {

                   port_status = Mi_Enlace.SendCmd("I0Z");
                   Thread.Sleep(40000);

                   return port_status;
              }

              /// <summary>
              /// Sends "I0X" and returns at once, with no wait.
              /// </summary>
              public override bool ReporteX()
              {

                   port_status = Mi_Enlace.SendCmd("I0X");

                   return port_status;
              }


              /// <summary>
              /// Sends one invoice item as one command: a tax prefix, a price field, a quantity
              /// field, then the description. When descuento is positive, a "p-" line discount
              /// follows. The returned status is from the discount command when one is sent.
              /// </summary>
              public override bool RenglonesFactura(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, decimal montoDescuento, Dictionary<string, string> ComandoAux)
              {
                  string function = "00000000";        // "precio" de prueba
                  string crc = "0000000000";          // monto de prueba
                  Decimal ProductQuantity = 0;	//Cantidad en la linea de Factura



                  double txamt = 0;

                  string DiscRate = "0000";
                  int DecimalPart = 0;
                  int IntegerPart = 0;


                  lcadena = string.Empty;
                  
                  string symbolq = string.Empty;
                  string symbolp = string.Empty;
                  Decimal symboltax;
                  // flag1 defaults to 2, the number of price decimals. digent is the price width
                  // and digdec the quantity width, both in digits.
                  int flag1 = 2, div = 1, digent = 10, digdec = 8, decent = 0, decdec = 2;
                  long valorent = 0;
                  string d4 = "";
                  StringBuilder strb = new StringBuilder("");
                  StringBuilder letra = new StringBuilder("");
                  StringBuilder strc = new StringBuilder("");


                  //Si viene del SS       
                  if (ComandoAux.Count > 0)
                  {
                      // When ComandoAux has any entries, the tax prefix is its "TASA" value taken
                      // verbatim (a space if absent) and the tasa argument is ignored. A null
                      // ComandoAux throws at the Count check.
                      if (ComandoAux.ContainsKey("TASA"))
                          lcadena = ComandoAux["TASA"].ToString();
                      else
                          lcadena = " ";

                      // FLAG1 must be an integer string, or Convert.ToInt32 throws
                      // FormatException.
                      if (ComandoAux.ContainsKey("FLAG1"))
                          flag1 = Convert.ToInt32(ComandoAux["FLAG1"].ToString());
                  }
                  else if (Decimal.TryParse(tasa, out symboltax))
                  {

                      // Rate mapping: 12 or 16 gives "!", 8 gives a double quote, 22 gives "#",
                      // and any other number, including 0, gives a space. TryParse uses the
                      // current culture.
                      if (symboltax == 12 || symboltax == 16)
                          lcadena = "!";
                      else if (symboltax == 8)
                          lcadena = "\"";
                      else if (symboltax == 22)
                          lcadena = "#";
                      else
                          lcadena = " ";
                  }
                  else if (tasa.Trim() == "!" || tasa.Trim() == "\"" || tasa.Trim() == "#")
                  {
                      // A tasa that already is one of the three prefix characters is used as is
                      // after trimming.
                      lcadena = tasa.Trim();
                  }
                  else
                  {
                      lcadena = " ";
                  }
                 
                  // Quantity always carries three decimals (thousandths), which matches
                  // DecimalesCantidad returning 3.
                  int iowo = 3;
                  // With flag1 3, quantity becomes "0000000" plus 10 digits (17 characters) and
                  // price becomes "0000" plus 12 digits (16 characters), with 2 price decimals.
                  // Any other flag1 gives an 8-digit quantity and a 10-digit price, with flag1
                  // price decimals.
                  if (flag1 == 3)
                  {
                      digent = 12;
                      digdec = 10;
                      decdec = 2;
                      DiscRate = "0000";
                      d4 = "0000000";
                  }
                  else
                  {
                      digent = 10;
                      digdec = 8;
                      decdec = flag1;
                      DiscRate = "";
                      d4 = "";
                  }

                  // div is 10^3 = 1000, used to scale the fractional part of the quantity.
                  div = int.Parse("1" + "".PadRight(iowo, '0'));
                  // The fraction is truncated to thousandths: 2.5 gives valorent 2 and decent 500,
                  // while 2.0005 gives decent 0.
                  valorent = (long)Decimal.Truncate(cantidad);
                  decent = (int)Decimal.Truncate((cantidad - valorent) * div);
                  // The integer part is left-padded so that integer plus three decimals fill
                  // digdec. An integer part longer than digdec-3 digits (5 by default) makes the
                  // pad count negative, and PadLeft then throws.
                  strb.Append("".PadLeft(digdec - (System.Convert.ToString(valorent).Trim().Length + iowo), '0'));
                  strb.Append(System.Convert.ToString(valorent).Trim());
                  if (decent == 0)
                  {
                      strc.Append("".PadRight(iowo, '0'));
                  }
                  else
                  {
                      // decent is left-padded to three digits: 0.05 gives 50, which becomes "050".
                      // With the default widths, 2.5 becomes symbolq "00002500".
                      strc.Append("".PadLeft(iowo - System.Convert.ToString(decent).Trim().Length, '0'));
                      strc.Append(System.Convert.ToString(decent).Trim());
                  }

                  letra.Append(strc);
                  symbolq = d4 + strb.ToString() + letra.ToString();
                  // The builders are emptied so they can be reused for the price.
                  strb.Length = 0;
                  strb.Capacity = 0;
                  letra.Length = 0;
                  letra.Capacity = 0;
                  strc.Length = 0;
                  strc.Capacity = 0;

                  // div becomes 10^decdec, which is 100 for two decimals.
                  div = int.Parse("1" + "".PadRight(decdec, '0'));
                  valorent = (long)Decimal.Truncate(precio);
                  decent = (int)Decimal.Truncate((precio - valorent) * div);
                  // Example with decdec 2 and precio 12.5: valorent 12, decent 50. Six zeros plus
                  // "12" plus "50" gives "0000001250", which is 10 digits.
                  strb.Append("".PadLeft(digent - (System.Convert.ToString(valorent).Trim().Length + decdec), '0'));
                  strb.Append(System.Convert.ToString(valorent).Trim());
                  // With zero decimals the fraction is dropped and the integer alone fills digent.
                  if (decdec == 0)
                  {
                      strc.Append("");
                  }
                  else
                  {
                      if (decent == 0)
                      {
                          strc.Append("".PadRight(decdec, '0'));
                      }
                      else
                      {
                          strc.Append("".PadLeft(decdec - System.Convert.ToString(decent).Trim().Length, '0'));
                          strc.Append(System.Convert.ToString(decent).Trim());
                      }
                  }
                  letra.Append(strc);
                  symbolp = DiscRate + strb.ToString() + letra.ToString();

                  ProductQuantity = cantidad * 1000;
                  function = function + ProductQuantity.ToString();
                  crc = crc + txamt.ToString();

                  // The trimmed description is padded to at least 37 characters and then cut to at
                  // most 117. A full command looks like "!" + "0000001250" + "00002500" +
                  // description.
                  descripcion = descripcion.Trim().PadRight(37, ' ');             // otra prueba para un look mas agradable
                  lcadena = lcadena + symbolp + symbolq + (descripcion.Length > 117 ? descripcion.Substring(0, 117) :descripcion);

                  port_status = Mi_Enlace.SendCmd(lcadena);

                  // Descuento

                  if (descuento > 0)
                  {
                      // The discount is a percentage written as "p-" plus two integer digits and
                      // two hundredths digits: 10.5 gives "p-1050". "{0:00}" does not truncate, so
                      // 150 gives "p-15000".
                      DecimalPart = 0;
                      IntegerPart = (int)Decimal.Truncate(descuento);
                      DecimalPart = (int)Decimal.Truncate((descuento - IntegerPart) * 100);
                      symbolq = string.Format("{0:00}", IntegerPart);
                      symbolq += string.Format("{0:00}", DecimalPart);
                      descuento *= 100;
                      DiscRate = descuento.ToString();
                      DiscRate = "0000" + DiscRate;
                      lcadena = "p-";
                      lcadena += symbolq;
                      port_status = Mi_Enlace.SendCmd(lcadena);
                  }
                  return port_status;
              }

              /// <summary>
              /// Delegates with an empty footer, so the DECRETO3085 lines are printed only when
              /// CierreFacturaParcialInterno is called directly with that text.
              /// </summary>
              public override bool CierreFacturaParcial3085(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
              {
                  return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
              }

              /// <summary>
              /// Same delegation as the 3085 variant, with an empty footer.
              /// </summary>
              public override bool CierreFacturaParcial(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
              {
                  return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
              }

              /// <summary>
              /// Collapses discount and surcharge into one net adjustment sent after a "3" command,
              /// then optionally prints the decree footer. Example: descuento 5 and recargo 2 send
              /// "p-0300"; recargo 7 and descuento 2 send "p+0500".
              /// </summary>
              public override bool CierreFacturaParcialInterno(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo, string MensajeFooter)
              {

                  int DecimalPart = 0;
                  int IntegerPart = 0;
                  string symbolq = string.Empty;
                  if (descuento > 0 || recargo > 0)
                  {
                      // When both values are zero, neither "3" nor an adjustment is sent, and
                      // port_status keeps its earlier value unless the footer is printed.
                      lcadena = "3";
                      port_status = Mi_Enlace.SendCmd(lcadena);

                      // Ties go to "p-": equal nonzero values send "p-0000".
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


                      // Same four-digit encoding as the line discount: 3.25 gives "0325".
                      IntegerPart = (int)Decimal.Truncate(recargo);
                      DecimalPart = (int)Decimal.Truncate((recargo - IntegerPart) * 100);
                      symbolq = string.Format("{0:00}", IntegerPart);
                      symbolq += string.Format("{0:00}", DecimalPart);
                      string DiscRate = "0000";
                      recargo *= 100;
                      DiscRate = recargo.ToString();
                      DiscRate = "0000" + DiscRate;
                      lcadena += symbolq;
                      port_status = Mi_Enlace.SendCmd(lcadena);

                  }

                  //rebaja decreto 3.085
                  if (MensajeFooter.Equals("DECRETO3085"))
                  {
                      // The footer is printed only for the exact, case-sensitive text
                      // "DECRETO3085", as lines i00 and i01. A null MensajeFooter throws here.
                      lcadena = "i00SE APLICARA REBAJA DEL I.V.A.";
                      port_status = Mi_Enlace.SendCmd(lcadena);
                      lcadena = "i01SEGUN DECRETO 3.085/G.0.41.239";
                      port_status = Mi_Enlace.SendCmd(lcadena);
                  }


                  return port_status;
              }

              /// <summary>
              /// Payment amounts are turned into strings with the current culture.
              /// CierreFacturaFinalS parses them back with decimal.Parse in that same culture.
              /// </summary>
              public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<string, decimal> formPago)
              {
                  Dictionary<string, string> auxPago = new Dictionary<string, string>();
                  foreach (KeyValuePair<string, decimal> Pago in formPago)
                      auxPago.Add(Pago.Key, Pago.Value.ToString());

                  return CierreFacturaFinalS(tipo, telef, direc, vendedor, turno, num_fac, caja, sucursal, cajero, totalItems, vuelto, totalPag, auxPago);
              }

              /// <summary>
              /// Sends one "2" command per payment code "02", "05" and "09" that has a positive
              /// amount, then "101". Of the arguments, only formPago and its FLAG1 entry affect
              /// what is sent.
              /// </summary>
              private int CierreFacturaFinalS(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<string, string> formPago)
              {
                  int flag1 = 2, div = 1, digent = 12, decent = 0, decdec = 2, i;
                  long valorent = 0;
                  bool pagosOk = true;
                  string symbol = "01";
                  string rep = "";
                  StringBuilder strb = new StringBuilder("");
                  StringBuilder letra = new StringBuilder("");
                  StringBuilder strc = new StringBuilder("");
                  StringBuilder strd = new StringBuilder("");

                  // With a null formPago, no payments are sent and only "101" goes out.
                  if (formPago != null)
                  {
                      if (formPago.ContainsKey("FLAG1"))
                          flag1 = Convert.ToInt32(formPago["FLAG1"].ToString());

                      // With flag1 3, the amount is "000" plus 14 digits with 2 decimals.
                      // Otherwise it is 12 digits with flag1 decimals.
                      if (flag1 == 3)
                      {
                          digent = 14;
                          decdec = 2;
                          rep="000";
                      }
                      else
                      {
                          digent = 12;
                          decdec = flag1;
                          rep="";
                      }

                      div = int.Parse("1" + "".PadRight(decdec, '0'));
                      // The three codes are always tried in the fixed order 02, 05, 09. Any other
                      // key in formPago is ignored.
                      for (i = 0; i < 3; i++)
                      {
                          switch (i)
                          {
                              case 0:
                                  symbol = "02";
                                  break;
                              case 1:
                                  symbol = "05";
                                  break;
                              case 2:
                                  symbol = "09";
                                  break;
                          }
                          // A code is skipped when it is missing, null or not positive. A
                          // non-numeric value makes decimal.Parse throw.
                          if (formPago.ContainsKey(symbol) && formPago[symbol] != null && decimal.Parse(formPago[symbol]) > 0)
                          {
                              valorent = (long)Decimal.Truncate(decimal.Parse(formPago[symbol]));
                              decent = (int)Decimal.Truncate((decimal.Parse(formPago[symbol]) - valorent) * div);
                              // Example with defaults and 100.5: valorent 100, decent 50. Seven
                              // zeros plus "100" plus "50" gives "000000010050", so the command is
                              // "202000000010050".
                              strb.Append("".PadLeft(digent - (System.Convert.ToString(valorent).Trim().Length + decdec), '0'));
                              strb.Append(System.Convert.ToString(valorent).Trim());
                              if (decdec == 0)
                              {
                                  strc.Append("");
                              }
                              else
                              {
                                  if (decent == 0)
                                  {
                                      strc.Append("".PadRight(decdec, '0'));
                                  }
                                  else
                                  {
                                      strc.Append("".PadLeft(decdec - System.Convert.ToString(decent).Trim().Length, '0'));
                                      strc.Append(System.Convert.ToString(decent).Trim());
                                  }
                              }
                              letra.Append(strc);
                              strd.Append(rep).Append(strb).Append(letra);
                              // Because && short-circuits, once one payment fails the later
                              // payments are not sent at all.
                              pagosOk = pagosOk && Mi_Enlace.SendCmd("2" + symbol + strd);
                          }
                          // The builders are cleared on every pass, whether or not a payment was
                          // sent, so no digits carry over to the next code.
                          strb.Length = 0;
                          strb.Capacity = 0;
                          letra.Length = 0;
                          letra.Capacity = 0;
                          strc.Length = 0;
                          strc.Capacity = 0;
                          strd.Length = 0;
                          strd.Capacity = 0;
                      }
                  }

                  // "101" closes the receipt after the payments, unless one was rejected; the method
                  // returns 1 only when the printer accepted every command.
                  port_status = pagosOk && Mi_Enlace.SendCmd("101");

                  // The bool outcome is returned as 1 or 0.
                  return port_status ? 1 : 0;
              }

              public override bool CierreDevolucion(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto)
              {
                  // A credit note is closed with "3" then a fixed "f01" payment of zero.
                  // True is returned only if both commands succeeded.
                  lcadena = "3";
                  port_status = Mi_Enlace.SendCmd(lcadena);

                  lcadena = "f01000000000000";
                  port_status = Mi_Enlace.SendCmd(lcadena) && port_status;

                  return port_status;
              }

              /// <summary>
              /// Sends the single command "7" and returns its result.
              /// </summary>
              public override bool AnularFactura()
              {
                  lcadena = "7";
                  port_status = Mi_Enlace.SendCmd(lcadena);

                  return port_status;
              }
                  
              /// <summary>
              /// Returns an empty string for any input.
              /// </summary>
              public string quita(string cadena)
              {
                  return string.Empty;
              }

              /// <summary>
              /// Sends a fixed "2" + "01" + 12-digit command in the same shape as the payments
              /// built in CierreFacturaFinalS. It returns "True" or "False" as text, not a model
              /// name.
              /// </summary>
              public override string Modelo2()
              {
                   lcadena = "201000000003000";
                   port_status = Mi_Enlace.SendCmd(lcadena);
                  return port_status.ToString();
              }

              /// <summary>
              /// Credit-note header. It reopens the link like EncabezadoFactura and uses the same
              /// XML mode. In field mode it sends six fixed lines with no name splitting; i02
              /// combines RIF and address, and i04 combines serial and invoice number.
              /// </summary>
              public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol)
              {
                  Mi_Enlace.CloseFpctrl();
                  Mi_Enlace.OpenFpctrl(PuertoImpresora);


                  if (!direccion.ToLower().Contains("<custom>".ToLower()))
                  {
                      lcadena = "i01Cliente: " + cliente;
                      port_status = Mi_Enlace.SendCmd(lcadena);
                      lcadena = "i02C.I./R.I.F. : " + rif + " Dirc: " + direccion;
                      port_status = Mi_Enlace.SendCmd(lcadena);
                      // Ndevol, serial and Nfact_profit are trimmed, so none of them may be null.
                      lcadena = "i03Dev: " + Ndevol.Trim();
                      port_status = Mi_Enlace.SendCmd(lcadena);
                      lcadena = "i04Serial: " + serial.Trim()+" Fact: "+Nfact_profit.Trim();
                      port_status = Mi_Enlace.SendCmd(lcadena);
                      lcadena = "i05Tlf: " + telefono;
                      port_status = Mi_Enlace.SendCmd(lcadena);
                      //Para la OKI
                      lcadena = "i06Fecha/Hora: " + fechafact.Substring(0, 10) + " " + fechafact.Substring(10, fechafact.Length - 10);
                      port_status = Mi_Enlace.SendCmd(lcadena);
                  }
                  else
                  {
                        // XML mode is identical to the invoice header: I102 lines, or I103 lines
                        // when there are none, numbered from i01.
                        XDocument xml = XDocument.Parse(direccion);
                        int ncont = 1;
                        var lineas = xml.Element("custom").Descendants("I102").Descendants("linea");

                        if (lineas.Count() == 0)
                            lineas = xml.Element("custom").Descendants("I103").Descendants("linea");

                        foreach (var Lin in lineas)
                        {
                            lcadena = "i" + ncont.ToString("0#") + Lin.Value;
                            port_status = Mi_Enlace.SendCmd(lcadena);
                            ncont++;
                        }
                  }



                  return port_status;
              }

              /// <summary>
              /// This overload sends nothing and always returns true.
              /// </summary>
              public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol, string tipo, string ncf, string ncf_afec, string exonerado, string Nfac_afec)
              {
                  return true;
              }

              /// <summary>
              /// Credit-note item. It uses the same field encoding as RenglonesFactura but with
              /// two-character tax prefixes: "d1" for 12 or 16, "d2" for 8, "d3" for 22, and "d0"
              /// otherwise or when ComandoAux lacks TASA.
              /// </summary>
              public override bool RenglonesDevolucion(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, Dictionary<string, string> ComandoAux)
              {
                  string function = "00000000";        // "precio" de prueba
                  string crc = "0000000000";          // monto de prueba
                  Decimal ProductQuantity = 0;	//Cantidad en la linea de Factura



                  double txamt = 0;

                  string DiscRate = "0000";
                  int DecimalPart = 0;
                  int IntegerPart = 0;



                  lcadena = string.Empty;

                  string symbolq = string.Empty;
                  string symbolp = string.Empty;
                  Decimal symboltax;
                  int flag1 = 2, div = 1, digent = 10, digdec = 8, decent = 0, decdec = 2;
                  long valorent = 0;
                  string d4 = "";
                  StringBuilder strb = new StringBuilder("");
                  StringBuilder letra = new StringBuilder("");
                  StringBuilder strc = new StringBuilder("");


                  //Si viene del SS       
                  if (ComandoAux.Count > 0)
                  {
                      if (ComandoAux.ContainsKey("TASA"))
                          lcadena = ComandoAux["TASA"].ToString();
                      else
                          lcadena = "d0";

                      if (ComandoAux.ContainsKey("FLAG1"))
                          flag1 = Convert.ToInt32(ComandoAux["FLAG1"].ToString());
                  }
                  else if (Decimal.TryParse(tasa, out symboltax))
                  {

                      if (symboltax == 12 || symboltax == 16)
                          lcadena = "d1";
                      else if (symboltax == 8)
                          lcadena = "d2";
                      else if (symboltax == 22)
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
                      lcadena = "d0";
                  }

                  int iowo = 3;
                  // Same width rules as invoice items: flag1 3 widens quantity to 17 characters
                  // and price to 16. Otherwise quantity has 8 digits and price 10 digits with
                  // flag1 decimals.
                  if (flag1 == 3)
                  {
                      digent = 12;
                      digdec = 10;
                      decdec = 2;
                      DiscRate = "0000";
                      d4 = "0000000";
                  }
                  else
                  {
                      digent = 10;
                      digdec = 8;
                      decdec = flag1;
                      DiscRate = "";
                      d4 = "";
                  }

                  // Quantity is encoded exactly as for invoice items. With defaults, 2.5 becomes
                  // "00002500".
                  div = int.Parse("1" + "".PadRight(iowo, '0'));
                  valorent = (long)Decimal.Truncate(cantidad);
                  decent = (int)Decimal.Truncate((cantidad - valorent) * div);
                  strb.Append("".PadLeft(digdec - (System.Convert.ToString(valorent).Trim().Length + iowo), '0'));
                  strb.Append(System.Convert.ToString(valorent).Trim());
                  if (decent == 0)
                  {
                      strc.Append("".PadRight(iowo, '0'));
                  }
                  else
                  {
                      strc.Append("".PadLeft(iowo - System.Convert.ToString(decent).Trim().Length, '0'));
                      strc.Append(System.Convert.ToString(decent).Trim());
                  }

                  letra.Append(strc);
                  symbolq = d4 + strb.ToString() + letra.ToString();
                  strb.Length = 0;
                  strb.Capacity = 0;
                  letra.Length = 0;
                  letra.Capacity = 0;
                  strc.Length = 0;
                  strc.Capacity = 0;

                  div = int.Parse("1" + "".PadRight(decdec, '0'));
                  valorent = (long)Decimal.Truncate(precio);
                  decent = (int)Decimal.Truncate((precio - valorent) * div);
                  // With 12.5 and two decimals, price becomes "0000001250". The full command is
                  // then "d1" + "0000001250" + "00002500" + description.
                  strb.Append("".PadLeft(digent - (System.Convert.ToString(valorent).Trim().Length + decdec), '0'));
                  strb.Append(System.Convert.ToString(valorent).Trim());
                  if (decdec == 0)
                  {
                      strc.Append("");
                  }
                  else
                  {
                      if (decent == 0)
                      {
                          strc.Append("".PadRight(decdec, '0'));
                      }
                      else
                      {
                          strc.Append("".PadLeft(decdec - System.Convert.ToString(decent).Trim().Length, '0'));
                          strc.Append(System.Convert.ToString(decent).Trim());
                      }
                  }
                  letra.Append(strc);
                  symbolp = DiscRate + strb.ToString() + letra.ToString();

                  ProductQuantity = cantidad * 1000;
                  function = function + ProductQuantity.ToString();
                  crc = crc + txamt.ToString();

                  // The description is padded to at least 37 and cut to at most 117 characters, as
                  // for invoice items.
                  descripcion = descripcion.Trim().PadRight(37, ' ');             // otra prueba para un look mas agradable
                  lcadena = lcadena + symbolp + symbolq + (descripcion.Length > 117 ? descripcion.Substring(0, 117) : descripcion);

                  port_status = Mi_Enlace.SendCmd(lcadena);

                  // Descuento

                  if (descuento > 0)
                  {
                      // The line discount uses the same "p-" four-digit encoding as for invoice
                      // items.
                      DecimalPart = 0;
                      IntegerPart = (int)Decimal.Truncate(descuento);
                      DecimalPart = (int)Decimal.Truncate((descuento - IntegerPart) * 100);
                      symbolq = string.Format("{0:00}", IntegerPart);
                      symbolq += string.Format("{0:00}", DecimalPart);
                      descuento *= 100;
                      DiscRate = descuento.ToString();
                      DiscRate = "0000" + DiscRate;
                      lcadena = "p-";
                      lcadena += symbolq;
                      port_status = Mi_Enlace.SendCmd(lcadena);
                  }
                  return port_status;


              }

              /// <summary>
              /// Sends a returned item in a different layout from the other item methods: a
              /// one-character tax prefix, a 9-digit price, a literal "0", an 8-digit quantity and
              /// the description. No discount is sent, and descuento is not used.
              /// </summary>
              public override bool DevuelveRenglon(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento)
              {
                  string function = "0000000000";        // "precio" de prueba
                  string crc = "00000000";          // monto de prueba
                  int ProductQuantity = 0;	//Cantidad en la linea de Factura
                  double txamt = 0;

                  string DiscRate = "0000";
                  int DecimalPart = 0;
                  int IntegerPart = 0;
                  lcadena = string.Empty;

                  // A negative quantity is made positive. The price keeps its sign.
                  if (cantidad < 0)
                      cantidad *= -1;

                  // Unlike the other item methods, tasa goes through Convert.ToDecimal, so
                  // non-numeric text throws instead of falling back. Rates other than 12, 16, 8
                  // and 22 use the character with code 0xA0.
                  decimal symboltax = System.Convert.ToDecimal(tasa);
                  if (symboltax == 12 || symboltax == 16)
                      lcadena = "¡";
                  else if (symboltax == 8)
                      lcadena = "¢";
                  else if (symboltax == 22)
                      lcadena = "£";
                  else
                      lcadena += (char)System.Convert.ToInt32("A0", 16);


                  IntegerPart = (int)Decimal.Truncate(cantidad);
                  // Quantity here uses thousandths in a three-digit slot: 2.5 gives "00002" +
                  // "500".
                  DecimalPart = (int)Decimal.Truncate((cantidad - IntegerPart) * 1000);
                  string symbolq = string.Format("{0:00000}", IntegerPart);
                  symbolq += string.Format("{0:000}", DecimalPart);

                  // Price has two decimals in a 7+2 layout: 12.5 gives "0000012" + "50". The
                  // format pads but does not truncate, so larger integers add digits.
                  IntegerPart = (int)Decimal.Truncate(precio);
                  DecimalPart = (int)Decimal.Truncate((precio - IntegerPart) * 100);
                  string symbolp = string.Format("{0:0000000}", IntegerPart);
                  symbolp += string.Format("{0:00}", DecimalPart);

                  function = function + ProductQuantity.ToString();
                  crc = crc + txamt.ToString();

                  // Only the trimmed description is cut, at 120 characters, with no padding.
                  lcadena = lcadena + symbolp + "0" + symbolq + (descripcion.Trim().Length > 120 ? descripcion.Trim().Substring(0, 120) : descripcion.Trim());

                  

                  port_status = Mi_Enlace.SendCmd(lcadena);

                  return port_status;
              }

              /// <summary>
              /// Sends "e" and returns its result.
              /// </summary>
              public override bool LimpiaBuffer()
              {
                  lcadena = "e";
                  port_status = Mi_Enlace.SendCmd(lcadena);

                  return port_status;
              }



              /// <summary>
              /// Capability answers are fixed: line and global discounts are allowed, while partial
              /// returns are not.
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
              /// Non-fiscal documents are sent as "800" lines: this opening line has fixed text,
              /// RenglonDocumentoNOFiscal sends each further line, and CierreDocumentoNOFiscal ends
              /// with an "810" line.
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

              public override bool CierreDocumentoNOFiscal(string linea)
              {
                  lcadena = "810" + linea;
                  port_status = Mi_Enlace.SendCmd(lcadena);

                  return port_status;
              }

              /// <summary>
              /// Uploads the "S1" report to nombre.txt in the working directory and returns
              /// characters 42 to 49 of its first line. A shorter line makes Substring throw. An
              /// empty file gives a null line and throws as well.
              /// </summary>
              public override string UltimoZ()
              {

                  port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");

                  using (StreamReader myFile = new StreamReader("nombre.txt"))
                  {
                      string content = null;
                      content = myFile.ReadLine();
                      return content.Substring(42, 8);
                  }
              }

              /// <summary>
              /// Same upload; characters 20 to 27 of the first line are returned.
              /// </summary>
              public override string UltimaFactura()
              {

                  port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");

                  using (StreamReader myFile = new StreamReader("nombre.txt"))
                  {
                      string content = null;
                      content = myFile.ReadLine();
                      return content.Substring(20, 8);
                  }
              }

              /// <summary>
              /// Same upload; characters 87 to 94 of the first line are returned.
              /// </summary>
              public override string UltimaNC()
              {

                  port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");

                  using (StreamReader myFile = new StreamReader("nombre.txt"))
                  {
                      string content = null;
                      content = myFile.ReadLine();
                      return content.Substring(87, 8);
                  }
              }


              /// <summary>
              /// Same upload; the 10 characters from offset 65 are returned.
              /// </summary>
              public override string SerialImpre()
              {

                   port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");

                  using (StreamReader myFile = new StreamReader("nombre.txt"))
                  {
                      string content = null;
                      content = myFile.ReadLine();
                      return content.Substring(65, 10);
                  }
                  
              }

              /// <summary>
              /// Reopens the link on this instance's port and returns CheckFprinter. Only
              /// ObjectDisposedException is turned into false; other exceptions reach the caller.
              /// </summary>
              public override bool ProbarConexion()
              {
                  try
                  {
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
              /// Returns the first iLongitud characters, or an empty string when iLongitud exceeds
              /// the length. For example, "ABC" with 2 gives "AB", while "ABC" with 5 gives "". A
              /// zero or negative length also gives "".
              /// </summary>
              public string FuncionLeft(string sCadena, int iLongitud)
              {
                  string sTemp = string.Empty;
                   
                  if (iLongitud > sCadena.Length)
                  {
                      return string.Empty;
                  }
                  else
                  {
                      for (int i = 0; i < iLongitud; i++)
                      {
                          sTemp += sCadena[i].ToString();
                      }
                      return sTemp;
                  }
              }

              public override bool PermiteRecargoGlobal()
              {
                  return true;
              }

              /// <summary>
              /// Sends "w" and returns its result directly, leaving port_status unchanged.
              /// </summary>
              public override bool AbrirGaveta()
              {
                  lcadena = "w";

                  return Mi_Enlace.SendCmd(lcadena);
              }

              /// <summary>
              /// Sends "@" plus the line and always returns true. The send result is kept only in
              /// port_status.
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

              /// <summary>
              /// In XML mode, "linea" elements under P102 (or P103 when P102 has none) are sent as
              /// "i" lines numbered from 01. Otherwise each non-empty argument is sent as an "@"
              /// line in the order comentario, vendedor, turno, caja, sucursal, supervisor, items;
              /// num_fac is not printed. A null argument is not equal to string.Empty, so it sends
              /// a bare "@".
              /// </summary>
              public override void imprimeComentarioFinal(string comentario, string vendedor, string turno, string num_fac, string caja, string sucursal, string supervisor, string items)
              {
                  if (comentario.ToLower().Contains("<custom>"))
                  {
                          int ncont = 1;
                          XDocument xml = XDocument.Parse(comentario);
                          var lineas = xml.Element("custom").Descendants("P102").Descendants("linea");

                          if (lineas.Count() == 0)
                              lineas = xml.Element("custom").Descendants("P103").Descendants("linea");

                          foreach (var Lin in lineas)
                          {
                              port_status = Mi_Enlace.SendCmd("i" + ncont.ToString("0#") + Lin.Value);
                              ncont++;
                          }
                  }
                  else
                  {

                      if (comentario != string.Empty)
                          port_status = Mi_Enlace.SendCmd("@" + comentario);
                      if (vendedor != string.Empty)
                          port_status = Mi_Enlace.SendCmd("@" + vendedor);
                      if (turno != string.Empty)
                          port_status = Mi_Enlace.SendCmd("@" + turno);
                      if (caja != string.Empty)
                          port_status = Mi_Enlace.SendCmd("@" + caja);
                      if (sucursal != string.Empty)
                          port_status = Mi_Enlace.SendCmd("@" + sucursal);
                      if (supervisor != string.Empty)
                          port_status = Mi_Enlace.SendCmd("@" + supervisor);
                      if (items != string.Empty)
                          port_status = Mi_Enlace.SendCmd("@" + items);
                  }
              }

              public override bool ManejaComentarioFinal()
              {
                  return true;
              }

              /// <summary>
              /// Same net discount or surcharge logic as CierreFacturaParcialInterno, after a "3"
              /// command, but with no footer. When both values are zero, nothing is sent and the
              /// previous port_status is returned.
              /// </summary>
              public override bool CierreDevolucionParcial(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo)
              {
                  int DecimalPart = 0;
                  int IntegerPart = 0;
                  string symbolq = string.Empty;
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
                          recargo = descuento - recargo;
                      }


                      IntegerPart = (int)Decimal.Truncate(recargo);
                      DecimalPart = (int)Decimal.Truncate((recargo - IntegerPart) * 100);

                      symbolq = string.Format("{0:00}", IntegerPart);
                      symbolq += string.Format("{0:00}", DecimalPart);

                      string DiscRate = "0000";
                      recargo *= 100;
                      DiscRate = recargo.ToString();
                      DiscRate = "0000" + DiscRate;
                      lcadena += symbolq;
                      port_status = Mi_Enlace.SendCmd(lcadena);
                  }

                  return port_status;

              }
              /// <summary>
              /// Fixed answers: ErrorEstatus is true and TipoComentarioRenglon is 1.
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
              /// Keeps characters 1 to 7 of the fiscal number and sends "RF" followed by that value
              /// twice. For example, "00001234" becomes "RF00012340001234". Input shorter than 8
              /// characters throws.
              /// </summary>
              public override bool ReimprimirFactura(string sNumeroFiscal)
              {
                  sNumeroFiscal = sNumeroFiscal.Substring(1, 7);
                  lcadena = "RF" + sNumeroFiscal + sNumeroFiscal;
                  port_status = Mi_Enlace.SendCmd(lcadena);

                  return port_status;
              }

              /// <summary>
              /// Same slicing as ReimprimirFactura, with the "RC" prefix.
              /// </summary>
              public override bool ReimprimirNotaDeCredito(string sNumeroFiscal)
              {
                  sNumeroFiscal = sNumeroFiscal.Substring(1, 7);
                  lcadena = "RC" + sNumeroFiscal + sNumeroFiscal;
                  port_status = Mi_Enlace.SendCmd(lcadena);

                  return port_status;
              }

              /// <summary>
              /// Capability flags for reprinting; both always return true.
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
              /// Three quantity decimals, matching the thousandths used when item quantities are
              /// encoded.
              /// </summary>
              public override int DecimalesCantidad()
              {
                  return 3;
              }
              /// <summary>
              /// Always throws NotImplementedException.
              /// </summary>
              public override string ModoImpre()
              {
                  throw new NotImplementedException();
              }

              /// <summary>
              /// Always returns an empty string.
              /// </summary>
              public override string TotalFactEnCurso()
              {
                  return "";
              }
              #endregion
          }
}
