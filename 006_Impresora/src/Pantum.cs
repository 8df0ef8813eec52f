using System;
using System.IO;
using TFHKADIR;
using System.Xml.Linq;
using System.Linq;
using System.Collections.Generic;


namespace Impresora
{   public class Pantum : Impresora
{
    #region Atributos
    private string puertoImpresora;
    public string lcadena;
    public bool port_status;
    #endregion

    public static TFHKADIR.Tfhka Mi_Enlace;

    public Pantum()
        : this("COM1")
    {
    }
    /// <summary>
    /// Inicializa la impresora a través del puerto colocado
    /// </summary>
    /// <param name="Puerto"></param>
    public Pantum(string Puerto)
    {
        // Mi_Enlace is static, so building another Pantum replaces the link used by every existing
        // instance, even one set to a different port.
        PuertoImpresora = Puerto;
        Mi_Enlace = new TFHKADIR.Tfhka(Puerto);
    }

    #region Propiedades
    public string PuertoImpresora
    {
        get { return puertoImpresora; }
        set { puertoImpresora = value; }
    }
    #endregion
    #region Metodos_Abstractos
    public override string[] MensajeError()
    {
        throw new NotImplementedException("mensajeError");
    }

    /// <summary>
    /// Devuelve el modelo de la impresora
    /// </summary>
    /// <returns></returns>
    public override string Modelo()
    {
        return "TFHKVENPANTUM";
    }

    /// <summary>
    /// Imprime el encabezado de una factura
    /// </summary>
    /// <param name="cliente">Nombre del cliente</param>
    /// <param name="rif">IFI o RIF del cliente</param>
    /// <param name="direccion">Dirección de despacho</param>
    /// <param name="telefono">Teléfono del cliente</param>
    /// <param name="Nfact_profit">Número de Factura de Profit</param>
    /// <returns></returns>
    public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit)
    {
        // The port is closed and reopened before each header, so every invoice starts on a freshly
        // opened link to PuertoImpresora.
        Mi_Enlace.CloseFpctrl();
        Mi_Enlace.OpenFpctrl(PuertoImpresora); // "COM1"
        // When direccion holds a <custom> XML block, it replaces the whole standard header. The
        // check ignores case, but the XML must still parse and have a root element named exactly
        // "custom".
        if (!direccion.ToLower().Contains("<custom>".ToLower()))
        {
            // Names longer than 30 characters are split across two lines. The rest of the name
            // goes on i02 and every later line moves down one slot, so the header uses i01 to i06
            // instead of i01 to i05.
            if (cliente.Length > 30)
            {
                lcadena = "i01Cliente: " + cliente.Substring(0, 30);
                port_status = Mi_Enlace.SendCmd(lcadena);
                lcadena = "i02" + cliente.Substring(30, cliente.Length - 30);
                port_status = Mi_Enlace.SendCmd(lcadena);
                lcadena = "i03C.I./R.I.F. : " + rif;
                port_status = Mi_Enlace.SendCmd(lcadena);
                lcadena = "i04Dirc: " + direccion;
                port_status = Mi_Enlace.SendCmd(lcadena);
                lcadena = "i05Tlf: " + telefono;
                port_status = Mi_Enlace.SendCmd(lcadena);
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
                lcadena = "i05Numero: " + Nfact_profit;
                port_status = Mi_Enlace.SendCmd(lcadena);
            }
        }
        else
        {
            XDocument xDoc = XDocument.Parse(direccion);
            int linea = 1;
            // Lines are taken from the I102 section first. The I103 section is used only when I102
            // has no "linea" elements.
            var query = from c in xDoc.Element("custom").Descendants("I102").Descendants("linea")
                        select c;
            if (query.Count() == 0)
                query = from c in xDoc.Element("custom").Descendants("I103").Descendants("linea")
                        select c;
            foreach (XElement comentario in query)
            {
                // The "0#" format pads the line number to two digits, so the first line is sent as
                // "i01".
                lcadena = "i" + linea.ToString("0#") + comentario.Value;                // solo hay 2 caracteres para la linea, pues va de i01 a i18
                port_status = Mi_Enlace.SendCmd(lcadena);
                linea = linea + 1;
            }
        }
        // Only the result of the last command sent is returned. An earlier failed line is hidden
        // when a later one succeeds, and when no line is sent at all the value left by the
        // previous call is returned.
        return port_status;
    }

    public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string tipo, string ncf, string exonerado)
    { return true; }

    /// <summary>
    /// Cierra el reporte dejándolo imprimir un par de segundos
    /// </summary>
    /// <returns></returns>
    public override bool ReporteZ()
    {
        port_status = Mi_Enlace.SendCmd("I0Z");
        // Blocks the calling thread for 40 seconds after the Z command is sent. On a UI thread the
        // form stops responding for that time.
        System.Threading.Thread.Sleep(40000);
        return port_status;
    }

    /// <summary>
    /// Lenguaje especial de Tfkha que realiza un reporte X de la impresora
    /// </summary>
    /// <returns></returns>
    public override bool ReporteX()
    {
        port_status = Mi_Enlace.SendCmd("I0X");
        return port_status;
    }

    /// <summary>
    /// Ingresa un renglón a la factura/Nota de Credito/Devolución
    /// </summary>
    /// <param name="tasa">Tasa</param>
    /// <param name="cantidad">Cantidad</param>
    /// <param name="precio">precio</param>
    /// <param name="descripcion">descripcion</param>
    /// <param name="codigo"></param>
    /// <param name="descuento">descuento</param>
    /// <returns></returns>
    public override bool RenglonesFactura(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, decimal montoDescuento, Dictionary<string, string> ComandoAux)
    {
        string s = "00000000";
        string m = "0000000000";
        decimal Ncant = 0;
        double Mtgr = 0;
        string d = "0000";
        int Pentero = 0;
        int Cent = 0;
        string strCantidad = string.Empty;
        string strPrecio = string.Empty;

        // When ComandoAux has any entries, it must contain the key "TASA". Its value is used as
        // the rate prefix as given, and the tasa argument is ignored.
        if (ComandoAux.Count > 0)
        {
            lcadena = ComandoAux["TASA"].ToString();
        }
        else
        {
            decimal aux;
            if (decimal.TryParse(tasa, out aux))
            {
                // A numeric rate of 12 or 16 maps to "!", 8 to "\"" and 22 to "#". Any other
                // number, such as 0, falls to " ". A value that is already one of those prefixes
                // is passed through unchanged.
                if (aux == 12 || aux == 16)
                    lcadena = "!";
                else if (aux == 8)
                    lcadena = "\"";
                else if (aux == 22)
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

        // Quantity is sent as 5 integer digits plus 3 truncated decimals. For example, 2.5 gives
        // "00002500" and 1.2345 gives "00001234".
        Pentero = (int)Decimal.Truncate(cantidad);
        Cent = (int)Decimal.Truncate((cantidad - Pentero) * 1000);
        strCantidad = string.Format("{0:00000}", Pentero);
        strCantidad += string.Format("{0:000}", Cent);
        // Price is sent as 8 integer digits plus 2 truncated cents. For example, 12.34 gives
        // "0000001234" and 9.999 gives "0000000999".
        Pentero = (int)Decimal.Truncate(precio);
        Cent = (int)Decimal.Truncate((precio - Pentero) * 100);
        strPrecio = string.Format("{0:00000000}", Pentero);
        strPrecio += string.Format("{0:00}", Cent);
        Ncant = cantidad * 1000;
        s = s + Ncant.ToString();
        m = m + Mtgr.ToString();
        // The description is padded to at least 37 characters and cut at 117, so short names still
        // fill a fixed-width field.
        descripcion = descripcion.Trim().PadRight(37, ' ');
        // The command is the rate prefix, then price, then quantity, then description, in that
        // order. The printer reads these fields by position.
        lcadena = lcadena +
                  strPrecio +
                  strCantidad +
                  (descripcion.Length > 117 ? descripcion.Substring(0, 117) : descripcion);
        port_status = Mi_Enlace.SendCmd(lcadena);

        // An item discount goes out as a separate "p-" command right after its line, so it applies
        // to the item just sent. Each part has two digits; for example, 5.5 gives "p-0550".
        if (descuento > 0)
        {
            Pentero = (int)Decimal.Truncate(descuento);
            Cent = (int)Decimal.Truncate((descuento - Pentero) * 100);
            strCantidad = string.Format("{0:00}", Pentero);
            strCantidad += string.Format("{0:00}", Cent);
            descuento = descuento * 100;
            d = descuento.ToString();
            d = "0000" + d;
            lcadena = "p-";
            lcadena += strCantidad;
            port_status = Mi_Enlace.SendCmd(lcadena);
        }

        return port_status;
    }

    /// <summary>
    /// Imprime el renglón de un cierre parcial de la factura-Antiguo
    /// </summary>
    /// <param name="descuento">correponde a la diferencia cuando el descuento es mayor que el recargo</param>
    /// <param name="recargo">corresponde a la diferencia cuando el recargo es mayor que el descuento</param>
    /// <returns></returns>
    public override bool CierreFacturaParcial3085(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
    {
        // Both partial-close entry points send no footer text, so the DECRETO3085 lines are never
        // printed through them.
        return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
    }
    
    
    /// <summary>
    /// Imprime el renglón de un cierre parcial de la factura-Modificado
    /// </summary>
    /// <param name="descuento">correponde a la diferencia cuando el descuento es mayor que el recargo</param>
    /// <param name="recargo">corresponde a la diferencia cuando el recargo es mayor que el descuento</param>
    /// <returns></returns>
    public override bool CierreFacturaParcial(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
    {
        return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
    }

    /// <summary>
    /// Imprime el renglón de un cierre parcial de la factura
    /// </summary>
    /// <param name="descuento"></param>
    /// <param name="recargo"></param>
    /// <returns></returns>
    public override bool CierreFacturaParcialInterno(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo, string MensajeFooter)
    {
        int Cent = 0;
        int Pentero = 0;
        string strPentero = string.Empty;

        // Nothing is sent when both values are zero or negative. Otherwise "3" is sent before the
        // adjustment.
        if (descuento > 0 || recargo > 0)
        {
            lcadena = "3";
            port_status = Mi_Enlace.SendCmd(lcadena);

            // Only the net difference is applied. For example, descuento 3 and recargo 1 give
            // "p-0200", and recargo 5 with descuento 2 gives "p+0300". When the two are equal and
            // positive, "p-0000" is sent.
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
            Pentero = (int)Decimal.Truncate(recargo);
            Cent = (int)Decimal.Truncate((recargo - Pentero) * 100);
            strPentero = string.Format("{0:00}", Pentero);
            strPentero += string.Format("{0:00}", Cent);
            string x = "0000";
            recargo = recargo * 100;
            x = recargo.ToString();
            x = "0000" + x;
            lcadena = lcadena + strPentero;
            port_status = Mi_Enlace.SendCmd(lcadena);
        }
        // The comparison is exact and case-sensitive.
        if (MensajeFooter.Equals("DECRETO3085"))
        {
            lcadena = "i00SE APLICARA REBAJA DEL I.V.A.";
            port_status = Mi_Enlace.SendCmd(lcadena);
            lcadena = "i01SEGUN DECRETO 3.085/G.0.41.239";
            port_status = Mi_Enlace.SendCmd(lcadena);
        }

        return port_status;
    }

    /// <summary>
    /// Imprime el cierre finl de la factura - factura,ticket,(NC?)
    /// </summary>
    /// <param name="tipo">1=contado  2=credito  3=devolucion</param>
    /// <param name="telef">telefono</param>
    /// <param name="direc">direccion</param>
    /// <param name="vendedor">codigo del vendedor</param>
    /// <param name="turno">el id del turno</param>
    /// <param name="num_fac">Número de la factura en Profit</param>
    /// <param name="caja"> la caja donde se imprime la factura</param>
    /// <param name="sucursal">sucursal donde se imprime la factura</param>
    /// <param name="cajero">codigo del cajero</param>
    /// <param name="totalItems">Cantidad en unidades de producto diferente</param>
    /// <returns></returns>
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
                                            Dictionary<string, decimal> formPago)
    {
        // The close reports 1 only if both commands succeeded, else 0. The payment arguments are
        // not used.
        lcadena = "3";
        port_status = Mi_Enlace.SendCmd(lcadena);
        lcadena = "f01000000000000";
        port_status = Mi_Enlace.SendCmd(lcadena) && port_status;
        return port_status ? 1 : 0;
    }

    public override bool CierreDevolucion(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto)
    {
        lcadena = "3";
        port_status = Mi_Enlace.SendCmd(lcadena);
        lcadena = "f01000000000000";
        port_status = Mi_Enlace.SendCmd(lcadena) && port_status;
        return port_status;
    }

    public string quita(string cadena)
    {
        return string.Empty;
    }

    /// <summary>
    /// Imprime la descargar el modelo de la impresora, es utilizado para controlar los distintos modelos
    /// </summary>
    /// <returns></returns>
    public override string Modelo2()
    {
        lcadena = "201000000003000";
        port_status = Mi_Enlace.SendCmd(lcadena);
        return port_status.ToString();
    }

    public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol)
    {
        Mi_Enlace.CloseFpctrl();
        Mi_Enlace.OpenFpctrl(PuertoImpresora); // "COM1"

        // A return header sends the customer's RIF, the name, the affected invoice number, its
        // date and the printer serial, each as a separate "i?*" line.
        if (!direccion.ToLower().Contains("<custom>".ToLower()))
        {   
            lcadena = "iR*" + rif;
            port_status = Mi_Enlace.SendCmd(lcadena);
            lcadena = "iS*" + cliente;
            port_status = Mi_Enlace.SendCmd(lcadena);
            lcadena = "iF*" + Nfact_profit;
            port_status = Mi_Enlace.SendCmd(lcadena);
            // fechafact must be at least 10 characters long. A space is inserted after the tenth
            // character; for example, "2020-01-0110:30" becomes "2020-01-01 10:30".
            lcadena = "iD*" + fechafact.Substring(0, 10) + " " + fechafact.Substring(10, fechafact.Length - 10);
            port_status = Mi_Enlace.SendCmd(lcadena);
            // Only the serial is trimmed; the other fields are sent as given.
            lcadena = "iI*" + serial.Trim();
            port_status = Mi_Enlace.SendCmd(lcadena);
        }
        else
        {
            XDocument xDoc = XDocument.Parse(direccion);
            int linea = 1;
            var query = from c in xDoc.Element("custom").Descendants("I102").Descendants("linea")
                        select c;
            if (query.Count() == 0)
                query = from c in xDoc.Element("custom").Descendants("I103").Descendants("linea")
                        select c;
            foreach (XElement comentario in query)
            {
                lcadena = "i" + linea.ToString("0#") + comentario.Value;                // solo hay 2 caracteres para la linea, pues va de i01 a i18
                port_status = Mi_Enlace.SendCmd(lcadena);
                linea = linea + 1;
            }
        }
        return port_status;
    }

    public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol, string tipo, string ncf, string ncf_afec, string exonerado, string Nfac_afec)
    {
        return true;
    }

    public override bool RenglonesDevolucion(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, Dictionary<string, string> ComandoAux)
    {
        string s = "00000000";
        string m = "0000000000";
        decimal Ncant = 0;
        double Mtgr = 0;
        string d = "0000";
        int Pentero = 0;
        int Cent = 0;
        string strCantidad = string.Empty;
        string strPrecio = string.Empty;

        // The same "TASA" key rule applies here. Return lines use the prefixes "d1", "d2", "d3"
        // and "d0" in place of the invoice prefixes.
        if (ComandoAux.Count > 0)
        {
            lcadena = ComandoAux["TASA"].ToString();
        }
        else
        {
            decimal aux;
            if (decimal.TryParse(tasa, out aux))
            {
                if (aux == 12 || aux == 16)
                    lcadena = "d1";
                else if (aux == 8)
                    lcadena = "d2";
                else if (aux == 22)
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
                // Any value that cannot be read as a rate is sent as "d0".
                lcadena = "d0"; // no se pudo interpretar el tipo de tasa
            }
        }
        
        // The quantity, price and description layout is the same as on invoice lines.
        Pentero = (int)Decimal.Truncate(cantidad);
        Cent = (int)Decimal.Truncate((cantidad - Pentero) * 1000);
        strCantidad = string.Format("{0:00000}", Pentero);
        strCantidad += string.Format("{0:000}", Cent);
        Pentero = (int)Decimal.Truncate(precio);
        Cent = (int)Decimal.Truncate((precio - Pentero) * 100);
        strPrecio = string.Format("{0:00000000}", Pentero);
        strPrecio += string.Format("{0:00}", Cent) ;
        Ncant = cantidad * 1000;
        s = s + Ncant.ToString();
        m = m + Mtgr.ToString();
        descripcion = descripcion.Trim().PadRight(37, ' ');
        lcadena = lcadena +
                  strPrecio +
                  strCantidad +
                  (descripcion.Length > 117 ? descripcion.Substring(0, 117) : descripcion);
        port_status = Mi_Enlace.SendCmd(lcadena);

        if (descuento > 0)
        {
            Pentero = (int)Decimal.Truncate(descuento);
            Cent = (int)Decimal.Truncate((descuento - Pentero) * 100);
            strCantidad = string.Format("{0:00}", Pentero);
            strCantidad += string.Format("{0:00}", Cent);
            descuento = descuento * 100;
            d = descuento.ToString();
            d = "0000" + d;
            lcadena = "p-";
            lcadena += strCantidad;
            port_status = Mi_Enlace.SendCmd(lcadena);
        }

        return port_status;
    }

    public override bool DevuelveRenglon(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento)
    {
        string s = "0000000000";
        string m = "00000000";
        int Pentero;
        int Cent;
        double Nund = 0;
        string d = "0000";
        double Mtgr = 0;

        string strCantidad = string.Empty;
        string strPrecio = string.Empty;

        lcadena = string.Empty;
        // Negative quantities are turned positive, because the line prefix already marks the line
        // as a return.
        if (cantidad < 0)
            cantidad = cantidad * (-1);

        // tasa must be numeric here; Convert.ToDecimal throws on any other text.
        decimal aux = Convert.ToDecimal(tasa);
        if ((aux == 12) || (aux == 16)) lcadena = "¡";
        else if (aux == 8) lcadena = "¢";
        else if (aux == 22) lcadena = "£";
        else lcadena = lcadena + (char)Convert.ToInt32("A0", 16); //si es exento

        Pentero = (int)Decimal.Truncate(cantidad);
        Cent = (int)Decimal.Truncate((cantidad - Pentero) * 1000);
        strCantidad = string.Format("{0:00000}", Pentero);
        strCantidad += string.Format("{0:000}", Cent);
        Pentero = (int)Decimal.Truncate(precio);
        Cent = (int)Decimal.Truncate((precio - Pentero) * 100);
        // This layout uses 7 integer price digits, and a "0" is placed between the price and the
        // quantity. The description may be up to 120 characters and is not padded.
        strPrecio = string.Format("{0:0000000}", Pentero);
        strPrecio += string.Format("{0:00}", Cent);
        s = s + Nund.ToString();
        m = m + Mtgr.ToString();
        lcadena = lcadena +
                  strPrecio +
                  "0" +
                  strCantidad +
                  (descripcion.Trim().Length > 120 ? descripcion.Trim().Substring(0, 120) : descripcion.Trim());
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
    /// Cierra el documento no fiscal
    /// </summary>
    /// <param name="linea"></param>
    /// <returns></returns>
    public override bool CierreDocumentoNOFiscal(string linea)
    {
        lcadena = "810" + linea;
        port_status = Mi_Enlace.SendCmd(lcadena);
        return port_status;
    }

    /// <summary>
    /// Retorna el número del último reporte Z
    /// </summary>
    public override string UltimoZ()
    {

        // Each call rewrites "nombre.txt" in the working directory and reads only its first line.
        // The fields come from fixed positions in that line: the Z number at 76 (4 characters),
        // the invoice at 20 (8), the credit note at 46 (8) and the serial at 91 (10).
        port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
        StreamReader lectura = new StreamReader("nombre.txt");
        string linea = null;
        linea = lectura.ReadLine();
        lectura.Close();
        // Throws when the line is shorter than the position read. ReadLine returns null on an
        // empty file, so Substring then throws as well.
        return linea.Substring(76, 4);
    }

    /// <summary>
    /// Retorna el número de la última factura fiscal
    /// </summary>
    public override string UltimaFactura()
    {
        port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
        StreamReader lectura = new StreamReader("nombre.txt");
        string linea = null;
        linea = lectura.ReadLine();
        lectura.Close();
        return linea.Substring(20, 8);
    }

    /// <summary>
    /// Retorna el número de la última nota de crédito fiscal
    /// </summary>
    public override string UltimaNC()
    {
        port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
        StreamReader lectura = new StreamReader("nombre.txt");
        string linea = null;
        linea = lectura.ReadLine();
        lectura.Close();
        return linea.Substring(46, 8);
    }

    /// <summary>
    /// Función que retorna el serial de la Impresora Fiscal
    /// </summary>
    public override string SerialImpre()
    {
        port_status = Mi_Enlace.UploadReportCmd("S1", "nombre.txt");
        StreamReader lectura = new StreamReader("nombre.txt");
        string linea = null;
        linea = lectura.ReadLine();
        lectura.Close();
        return linea.Substring(91, 10);
    }

    public override bool ProbarConexion()
    {
        try
        {
            Mi_Enlace.CloseFpctrl();
            // The port is reopened before the check, so a stale handle does not cause a false
            // result.
            Mi_Enlace.OpenFpctrl(PuertoImpresora);

            return Mi_Enlace.CheckFprinter();
        }
        catch (ObjectDisposedException)
        {
            return false;
        }
    }

    /// <summary>
    /// FUNCIONES AUXILIARES
    /// </summary>
    public string FuncionLeft(string sCadena, int iLongitud)
    {
        string FuncionLeft = string.Empty;

        // Returns empty, not the whole string, when more characters are asked for than exist.
        if (iLongitud > sCadena.Length)
        {
            return string.Empty;
        }

        for (int i = 0; i < iLongitud; i++)
        {
            FuncionLeft += sCadena[i].ToString();
        }
        return FuncionLeft;
    }

    /// <summary>
    /// Verifica si el Modelo de la Impresora Permite Recargo Global.
    /// </summary>
    public override bool PermiteRecargoGlobal()
    {
        return true;
    }

    /// <summary>
    /// Abre la Gaveta De Dinero.
    /// </summary>
    public override bool AbrirGaveta()
    {
        lcadena = "w";
        return Mi_Enlace.SendCmd(lcadena);
    }
    #region FACTURACION DE RESTAURANT - PARTE 1

    /// <summary>
    /// Imprime Comentario Al Inicio de la Factura
    /// </summary>
    /// <param name="linea"></param>
    /// <returns></returns>
    public override bool RenglonesComentario(string linea)
    {
        // The comment is always reported as printed, whatever SendCmd returned.
        port_status = Mi_Enlace.SendCmd("@" + linea);
        return true;
    }

    /// <summary>
    /// Modelo Permite Imprimir Comentarios
    /// </summary>
    /// <returns></returns>
    public override bool ManejaComentario()
    {
        return true;
    }

    /// <summary>
    /// Imprime Comentario Al Final de la Factura
    /// </summary>
    /// <param name="comentario"></param>
    /// <param name="vendedor"></param>
    /// <param name="turno"></param>
    /// <param name="num_fac"></param>
    /// <param name="caja"></param>
    /// <param name="sucursal"></param>
    /// <param name="supervisor"></param>
    /// <param name="items"></param>
    public override void imprimeComentarioFinal(string comentario, string vendedor, string turno, string num_fac, string caja, string sucursal, string supervisor, string items)
    {
        
        // Unlike the header check, this one lowers only the comment and not the tag. It finds
        // "<custom>" in any case, but the XML root must still be "custom". Lines come only from
        // the P107 section.
        if (comentario.ToLower().Contains("<custom>"))
        {

            XDocument xDoc = XDocument.Parse(comentario);
            int linea = 1;
            var query = from c in xDoc.Element("custom").Descendants("P107").Descendants("linea")
                        select c;
            foreach (XElement coment in query)
            {
                port_status = Mi_Enlace.SendCmd("i" + linea.ToString("0#") + coment.Value);
                linea += 1;
            }
        }
        else
        {
            // Empty values are skipped so that no blank "@" lines are printed. A null value is not
            // empty, so it is still sent.
            if (comentario != String.Empty)
                port_status = Mi_Enlace.SendCmd("@" + comentario);
            if (vendedor != String.Empty)
                port_status = Mi_Enlace.SendCmd("@" + vendedor);
            if (turno != String.Empty)
                port_status = Mi_Enlace.SendCmd("@" + turno);
            if (caja != String.Empty)
                port_status = Mi_Enlace.SendCmd("@" + caja);
            if (sucursal != String.Empty)
                port_status = Mi_Enlace.SendCmd("@" + sucursal);
            if (supervisor != String.Empty)
                port_status = Mi_Enlace.SendCmd("@" + supervisor);
            if (items != String.Empty)
                port_status = Mi_Enlace.SendCmd("@" + items);
        }
    }

    /// <summary>
    /// Modelo Permite Imprimir Comentario Final
    /// </summary>
    /// <returns></returns>
    public override bool ManejaComentarioFinal()
    {
        return true;
    }

    /// <summary>
    /// Cierre Devolución Parcial.
    /// </summary>
    /// <param name="descuento"></param>
    /// <param name="recargo"></param>
    /// <param name="montoDescuento"></param>
    /// <param name="montoRecargo"></param>
    /// <returns></returns>
    public override bool CierreDevolucionParcial(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo)
    {
        int Cent = 0;
        int Pentero = 0;
        string strPentero = string.Empty;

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
            Pentero = (int)Decimal.Truncate(recargo);
            Cent = (int)Decimal.Truncate((recargo - Pentero) * 100);
            strPentero = string.Format("{0:00}", Pentero);
            strPentero += string.Format("{0:00}", Cent);
            string x = "0000";
            recargo = recargo * 100;
            x = recargo.ToString();
            x = "0000" + x;
            lcadena = lcadena + strPentero;
            port_status = Mi_Enlace.SendCmd(lcadena);
        }

        return port_status;
    }

    /// <summary>
    /// Error Estatus.
    /// </summary>
    /// <returns></returns>
    public override bool ErrorEstatus()
    {
        return true;
    }

    /// <summary>
    /// Tipo Comentario Renglon.
    /// </summary>
    /// <returns></returns>
    public override short TipoComentarioRenglon()
    {
        return 1;
    }

    /// <summary>
    /// Reimprimir Factura.
    /// </summary>
    /// <param name="sNumeroFiscal"></param>
    /// <returns></returns>
    public override bool ReimprimirFactura(string sNumeroFiscal)
    {
        // The first character is dropped and the next seven are kept, so the string must be at
        // least 8 characters long. For example, "00001234" gives "0001234". The same number is
        // sent twice, as the start and the end of a range, so exactly one document is reprinted.
        sNumeroFiscal = sNumeroFiscal.Substring(1, 7);
        lcadena = "RF" + sNumeroFiscal + sNumeroFiscal;
        port_status = Mi_Enlace.SendCmd(lcadena);
        return port_status;
    }

    /// <summary>
    /// Reimprimir Nota de Crédito.
    /// </summary>
    /// <param name="sNumeroFiscal"></param>
    /// <returns></returns>
    public override bool ReimprimirNotaDeCredito(string sNumeroFiscal)
    {
        // The trimming and the single-document range are the same as for invoices, with the "RC"
        // prefix.
        sNumeroFiscal = sNumeroFiscal.Substring(1, 7);
        lcadena = "RC" + sNumeroFiscal + sNumeroFiscal;
        port_status = Mi_Enlace.SendCmd(lcadena);
        return port_status;
    }

    /// <summary>
    /// Reimprimir Factura N.
    /// </summary>
    /// <returns></returns>
    public override bool ReimprimeFactura()
    {
        return true;
    }

    /// <summary>
    /// Reimprimir Nota de Crédito.
    /// </summary>
    /// <returns></returns>
    public override bool ReimprimeNotaDeCredito()
    {
        return true;
    }

    #endregion
    /// <summary>
    /// Determina si la impresora permite Descuento del 100% en renglon
    /// </summary>
    /// <returns></returns>
    public override bool Permite100x100DescRenglon()
    {
        return true;
    }


    /// <summary>
    /// Cantidad de decimales de la impresora, debe tomarse luego de una venta de un item. 
    /// Especialmente si tiene chip fiscal.
    /// </summary>        
    public override int DecimalesCantidad()
    {
        return 3; // con la Pantum no hay problemas con las cantidades;
    }

    /// <summary>
    /// Devuelve el modo de impresión ej: fiscal, no fiscal, normal o ensayo
    /// </summary>        
    public override string ModoImpre()
    {
        throw new NotImplementedException();
    }

    /// <summary>
    /// Consultas el total de la factura en curso canceladas las formas de pago para imprimir Totales y Sub totales 
    /// </summary>        
    public override String TotalFactEnCurso()
    {
        return "";
    }


    #endregion
}
}
