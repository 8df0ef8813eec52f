using System;
using System.Collections.Generic;
using System.Text;
using System.Runtime.InteropServices;

namespace Impresora
{
    ///<summary>herencia de impresora dominicana, valida y manipula la libreria de impresora Oki 28F/28DF</summary>
    public class OkiDominicana : Impresora
    {
        #region Atributos
        
        string Sucursal = "00000001";
        string Caja = "0001";
        ///<summary>subtotal de la factura que esta en curso</summary>
        int SubtotalParcial;
        #endregion

        #region Metodos dll
        [DllImport("vmaxfpi.dll")]
        public static extern int OpenSerialPort(int puerto, int velocidad);

        [DllImport("vmaxfpi.dll")]
        public static extern int CloseSerialPort();

        [DllImport("vmaxfpi.dll")]
        public static extern int AddMessageField(string szField, int lFieldLength);

        [DllImport("vmaxfpi.dll")]
        public static extern int SendSerialMessage();

        [DllImport("vmaxfpi.dll")]
        public static extern int GetCommunicationState();

        [DllImport("vmaxfpi.dll")]
        public static extern int GetLastCommError();

        [DllImport("vmaxfpi.dll")]
        public static extern void PurgeMessage();

        [DllImport("vmaxfpi.dll")]
        public static extern int GetMessageField(
            byte [] szField,
            ref int lFieldLength,
            int lAnswerField);

        #endregion
        
       

        #region implementacion

        public override bool ProbarConexion()
        {
            try
            {
                // Always uses port 1 at 9600 baud; a return of 0 means the port opened. The port
                // is left open afterwards for the following commands.
                int ret = OpenSerialPort(1, 9600);
                if (ret == 0)
                    return true;
                return false;
            }
            catch(System.ObjectDisposedException)
            {
                return false;
            }

        }

        public override string Modelo()
        {
            return "OKI PRINTING SOLUTIONS";
        }

        public override string Modelo2()
        {
            return string.Empty;
        }

        public override bool ReporteX()
        {
            // Report command 8/5, with zero extension bytes, asks for an X report grouped into
            // one; only a 0 error code counts as success.
            int iResultado = Reporte(0x08, 0x05, 0, 0);
            return iResultado == 0 ? true : false;
        }

        public override bool ReporteZ()
        {
            int iResultado = Reporte(0x02, 0x05, 0, 0);
            return iResultado == 0 ? true : false;
        }

        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit)
        {
            // Type 0 opens a final-consumer invoice; the referenced-document field is empty
            // because a sale refers to nothing else.
            bool respuesta = AbrirCF(0, 0,Sucursal,Caja,Nfact_profit,cliente,rif,"");
            return respuesta;
        }

        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string tipo, string ncf, string exonerado)
        {
            return true;
        }

        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol)
        {
            // A credit note is type 2 and passes the invoice number as the referenced document,
            // while Ndevol becomes the document's own number.
            bool respuesta = AbrirCF(2, 0, Sucursal, Caja, Ndevol, cliente, rif, Nfact_profit);
            return respuesta;
        }

        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol, string tipo, string ncf, string ncf_afec, string exonerado, string Nfac_afec)
        {
            return true;
        }
        /// <param name="descripcion">Cuidado: el tamaño de la cadena influye en la impresión. Cuanto menor sea, menor será la letra.</param>
        public override bool RenglonesFactura(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, decimal montoDescuento, Dictionary<string, string> ComandoAux)
        {
            int iCantidad = getCantidadE(cantidad);
            int iPrecio = getPrecioE(precio * (100 - descuento) / 100);
            int iTasa = getTasaE(tasa);
            bool respuesta = ItemCF(0, descripcion, iCantidad, iPrecio, iTasa);
            return respuesta;
        }

        public override bool RenglonesDevolucion(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, Dictionary<string, string> ComandoAux)
        {
            int iCantidad = getCantidadE(cantidad);
            int iPrecio = getPrecioE(precio * (100 - descuento) / 100);
            int iTasa = getTasaE(tasa);
            // Returns are printed with item type 0, like sales; the document type was already set
            // to credit note when it was opened.
            bool respuesta = ItemCF(0, descripcion, iCantidad, iPrecio, iTasa);
            return respuesta;
        }

        /// <summary>
        /// no se usa en la impresora dominicana
        /// </summary>
        public override bool CierreFacturaParcial3085(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
        }

        public override bool CierreFacturaParcial(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo,string.Empty);
        }

        public override bool CierreFacturaParcialInterno(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo, string MensajeFooter)
        {
            // The subtotal must be requested first because it sets SubtotalParcial, which the
            // payment below relies on; skipping it would pay the previous document's amount.
            if (!SubtotalCF())
                return false;
            // The payment is always the full subtotal the printer reported, in a single payment of
            // form 1, so the amount paid equals the amount owed and no change is computed.
            if (!PagoCF(0, 1, SubtotalParcial))
                return false;
            return true;
        }

        public override bool CierreDevolucionParcial(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo)
        {
            if (!SubtotalCF())
                return false;
            if (!PagoCF(0, 1, SubtotalParcial))
                return false;
            return true;
        }

        public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<string, decimal> formPago)
        {
            // Returns the printer's error code directly, so 0 means success to callers, unlike the
            // bool methods.
            return CerrarCF();
        }

        public override bool CierreDevolucion(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto)
        {
            int ret = CerrarCF();
            // Turns the error code into a bool, where only 0 counts as success.
            return ret == 0 ? true : false;
        }
        

        public override string SerialImpre()
        {
            // Trim removes the padding the printer adds around the serial.
            return ObtenerSerial().Trim();
        }

        public override string UltimaFactura()
        { 
            return ObtenerInformacionCF(TipoInformacion.NIFUltimoDocumentoVenta);
        }

        public override string UltimaNC()
        {
            return string.Empty;
        }

        public override string UltimoZ()
        {
            string sUltimoZ = ObtenerInformacionCF(TipoInformacion.NumeroCierreZ);
            // Convert.ToInt32 strips leading zeros from the field, so a value like "0042" becomes
            // "42"; a non-numeric or empty answer throws FormatException here.
            return Convert.ToInt32(sUltimoZ).ToString();
        }

        public override bool DevuelveRenglon(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento)
        {
            int iCantidad = getCantidadE(cantidad);
            int iPrecio = getPrecioE(precio * (100 - descuento) / 100);
            int iTasa = getTasaE(tasa);
            bool respuesta = ItemCF(1, descripcion, iCantidad, iPrecio, iTasa);
            return respuesta;
        }

        public override bool LimpiaBuffer()
        {
            PurgeMessage();
            return true;
        }

        public override bool AnularFactura()
        {
            throw new NotImplementedException();
        }

        public override bool AbreDocumentoNOFiscal()
        {
            throw new NotImplementedException();
        }

        public override bool RenglonDocumentoNOFiscal(string linea)
        {
            throw new NotImplementedException();
        }

        public override bool CierreDocumentoNOFiscal(string linea)
        {
            throw new NotImplementedException();
        }

        public override bool AbrirGaveta()
        {
            throw new NotImplementedException();
        }

        public override bool RenglonesComentario(string linea)
        {
            throw new NotImplementedException();
        }

        public override void imprimeComentarioFinal(string comentario, string vendedor, string turno, string num_fac, string caja, string sucursal, string supervisor, string items)
        {
            throw new NotImplementedException();
        }

        public override string ModoImpre()
        {
            throw new NotImplementedException();
        }

        public override string[] MensajeError()
        {
            throw new NotImplementedException();
        }

        public override bool ErrorEstatus()
        {
            throw new NotImplementedException();
        }

        public override bool ManejaComentario()
        {
            return false;
        }

        public override bool ManejaComentarioFinal()
        {
            return false;
        }

        public override bool PermiteRecargoGlobal()
        {
            return false;
        }

        public override bool CapacidadDevuelveRparcial()
        {
            return false;
        }
        #endregion


        #region Metodo

        private int getTasaE(string tasa)
        {
            int tasaE = 0;
            // A tax code that is not an integer becomes 0, which the item command reads as the
            // first tax category.
            int.TryParse(tasa,out tasaE);
            return tasaE;
        }


        /// <summary>
        /// OKI trabaja con 2 decimales en el precio
        /// </summary>
        private int getPrecioE(decimal precio)
        {
            // Prices are sent as integers in hundredths, for example 12.345 becomes 1234.5, and
            // Convert.ToInt32 rounds it to 1234 (banker's rounding, so ties go to the even value);
            // values above about 21 million overflow and throw.
            precio *= 100;
            return Convert.ToInt32(precio);
        }

        /// <summary>
        /// la impresora OKI trabaja con 3 decimales en la cantidad
        /// </summary>
        private int getCantidadE(decimal cantidad)
        {
            // Quantities are sent as integers in thousandths, for example 2.5 becomes 2500; more
            // than three decimals get rounded, and quantities above about 2.1 million throw
            // OverflowException.
            cantidad *= 1000;
            return Convert.ToInt32(cantidad);
        }


        //Apertura de la impresion
        //iTipo: 0: Consumidor final
        //       1: Credito fiscal
        //       2: Nota de credito
        //iLogo: 0: logotipo = sRazonSocial (Max. 20 caracteres)
        //sSucursal: Debe ser igual a "00000001" (sano)
        //sCaja: Numero de caja (Max. 4 caracteres numericos)
        //sNcf: Numero de la factura (Max 11)
        //facturas B: B010000001
        //sRazonSocial: Razon social del cliente
        //sRnc: Rif del cliente
        //Retorna true si la impresora no reporto errores, false si no
        private bool AbrirCF(
            Int32 iTipo,
            Int32 iLogo,
            String sSucursal,
            String sCaja,
            String sNcf,
            String sRazonSocial,
            String sRnc,
            String sNcfRef)
        {
            //Inicia los comandos
            int ret = IniciarComandos(0x0A, 0x01, 0x00, iTipo);
            //Establece el logo
            ret = AddMessageField(string.Format("{0:00}", iLogo), 2);
            // An empty field is still added so that the later fields stay in the positions the
            // printer expects; the fields are identified by position, not by name.
            ret = AddMessageField(string.Empty, 0);
            //Datos de caja, no es necesario indicarlos a menos que se estén 
            //usando varias cajas
            ret = AddMessageField(sSucursal, sSucursal.Length);
            ret = AddMessageField(sCaja, sCaja.Length);
            //Datos de la factura
            ret = AddMessageField(sNcf, sNcf.Length);
            ret = AddMessageField(sRazonSocial, sRazonSocial.Length);
            ret = AddMessageField(sRnc, sRnc.Length);
            ret = AddMessageField(sNcfRef, sNcfRef.Length);
            //Envía el mensaje a la impresora
            ret = SendSerialMessage();
            //Espera que la impresora reciba completamente el mensaje
            do
            {
                ret = GetCommunicationState();
            }
            while (ret == 2);
            //Si llega aquí 'ret' contiene cualquier código de error que 
            //la impresora haya generado al recibir el mensaje
            return GetLastCommError() == 0;
        }

        //Comando inicial
        //SComandoX: Letra 'x' del comando 
        //sComandoY: Letra 'y' del comando 
        //sComandoExX: Letra 'x' del comando de extención (0x00 por defecto)
        //sComandoExY: Letra 'y' del comando de extención (0x00 por defecto)
        //Retorna el resultado de agregar el ultimo campo
        private static Int32 IniciarComandos(
          Int32 sComandoX,
          Int32 sComandoY,
          Int32 sComandoExX,
          Int32 sComandoExY)
        {
            //Limpia el buffer interno del DLL
            PurgeMessage();
            Int32 ret;
            //Prepara los strings
            String campo1;
            // Each command number becomes one character, so the two bytes travel as a
            // two-character field; values above 0xFFFF would throw in Convert.ToChar.
            Char[] campo1Ch =
            {
                Convert.ToChar(sComandoX),
                Convert.ToChar(sComandoY)
            };
            campo1 = new String(campo1Ch);
            String campo2;
            Char[] campo2Ch =
           {
                Convert.ToChar(sComandoExX),
                Convert.ToChar(sComandoExY)
            };
            campo2 = new String(campo2Ch);
            //Prepara el mensaje que será enviado a la impresora
            ret = AddMessageField(campo1, 2);
            ret = AddMessageField(campo2, 2);
            return ret;
        }

        //Item de la factura
        //Los comandos pueden variar, dependiendo de la venta y de la impresora
        //Ver documento de la impresora para los detalles
        //iTipo: 0: Venta
        //       1: Anulación
        //sDescripcion: Descripción del item (Max. 20 letras)
        //lCantidad: La cantidad de items (multiplicar por 1000 sí la impresora es la 330DF)
        //lPrecio: El precio del item (multiplicar por 100 sí la impresora es la 330DF)
        //iTasa: 0: Exento
        //       1: 8% (7% en la 330DF)
        //       2: 16%(8% en la 330DF)
        //       3: 27% (sólo en la 330DF)
        //Retorna true si la impresion no tuvo errores, false si tuvo al menos uno
        private bool ItemCF(
          Int32 iTipo,
          String sDescripcion,
          Int32 lCantidad,
          Int32 lPrecio,
          Int32 iTasa)
        {
            //Limpia el buffer de la DLL
           PurgeMessage();
            Int32 ret ;
            //Prepara los strings
            String campo1 ;
            Char[] campo1Ch =
            {
                '\n',
                Convert.ToChar(0x02)
            };
            campo1 = new String(campo1Ch);
            String campo2;
            Char[] campo2Ch = 
            { 
                '\0',
                Convert.ToChar(iTipo)
            };
            campo2 = new String(campo2Ch);
            ret = AddMessageField(campo1, 2);
            ret = AddMessageField(campo2, 2);
            // The empty fields below are placeholders that keep description, quantity, price and
            // tax in their expected positions; deleting one shifts every later field.
            ret = AddMessageField(
                    /* código */ "",
                      0);
            ret = AddMessageField(
                    /* descuento o recargo %*/ "",
                      0);
            ret = AddMessageField(
                    /*Tasa */  "",
                      0);
            ret = AddMessageField(
                    /*Unidad de medida*/  "",
                      0);
            ret = AddMessageField(
                    /*Dígitos decimales*/  "",
                      0);
            ret = AddMessageField(
                    /*Monto de descuento o recargo*/  "",
                      0);
            ret = AddMessageField(
                      "",
                      0);
            ret = AddMessageField(
                      "",
                      0);
            ret = AddMessageField(
                      "",
                      0);
            // Description length is sent as-is; the printer decides what to do with longer text.
            ret = AddMessageField(sDescripcion, sDescripcion.Length);
            ret = AddMessageField(
                    /* cantidad */ string.Format("{0:0}",lCantidad),
                     string.Format("{0:0}", lCantidad).Length);
            ret = AddMessageField(
                    /*precio multiplicado por*/ string.Format("{0:0}", lPrecio),
                     string.Format("{0:0}", lPrecio).Length);
            ret = AddMessageField(
                    /* tasa */ string.Format("{0:0}", iTasa),
                     string.Format("{0:0}", iTasa).Length);
            ret = SendSerialMessage();
            do
            {
                ret = GetCommunicationState();
            }
            while (ret == 2);
            return GetLastCommError() == 0  ;
        }

        //Subtotal de la factura
        //Retorna true si la impresora no reporto errores, false si no
        private bool SubtotalCF()
        {
            Int32 ret ;
            Int32 sTamRespuesta = 0; ;
            // 150-byte answer buffer; the DLL is expected to write no more than this.
            Byte[] respuesta = new Byte[0x96];
            //Limpia la DLL
            PurgeMessage();
            //Prepara los strings
            String campo1 ;
            Char[] campo1Ch =
            {
                '\n',
                Convert.ToChar(0x03)
            };
            campo1 = new String(campo1Ch);
            String campo2;
            Char[] campo2Ch = 
            { 
                Convert.ToChar(0),
                Convert.ToChar(0)
            };
            campo2 = new String(campo2Ch);
            
            ret = AddMessageField(campo1, 2);
            ret = AddMessageField(campo2, 2);
            ret = SendSerialMessage();
            do
            {
                ret = GetCommunicationState();
            }
            while (ret == 2);
            ret = GetLastCommError();
            if (ret != 0)
                return false;
            // Field 5 of the answer holds the subtotal in the printer's own integer units, already
            // scaled, so it can be passed straight to PagoCF.
            ret = GetMessageField(respuesta, ref sTamRespuesta, 5);
            String sConvierte;
            sConvierte = System.Text.Encoding.ASCII.GetString(respuesta);
            // A zero-length answer sets the subtotal to 0, and text that fails to parse also
            // leaves SubtotalParcial at 0, so the following payment is then sent as zero.
            if (sTamRespuesta > 0)
                    Int32.TryParse(sConvierte.ToString().Substring(0, sTamRespuesta), out SubtotalParcial);
                    else
                SubtotalParcial = 0;            
            
            
            return true;
        }

        //Totaliza la factura
        //Retorna true si la impresion no tuvo errores, false si tuvo al menos uno
        private bool PagoCF(long iTipo, int iForma, long lMonto)
        {
            Int32 ret;
            //Limpia la DLL
            PurgeMessage();
            //Prepara los strings
            String campo1 ;
            Char[] campo1Ch =
            {
                '\n',
                Convert.ToChar(0x05)
            };
            campo1 = new String(campo1Ch);
            String campo2;
            Char[] campo2Ch = 
            { 
                Convert.ToChar(0),
                Convert.ToChar(iTipo)
            };
            campo2 = new String(campo2Ch);
            ret = AddMessageField(campo1, 2);
            ret = AddMessageField(campo2, 2);
            // The payment form is padded to three digits, for example 1 becomes "001", because the
            // field length is fixed at 3.
            ret = AddMessageField(
                    /* forma de pago */ iForma.ToString("D3"),3);
            ret = AddMessageField(
                    /* monto de la forma de pago */string.Format("{0:0}", lMonto),
                     string.Format("{0:0}", lMonto).Length);
            ret = AddMessageField(
                    /* nombre de la moneda */ "",
                      0);
            ret = AddMessageField(
                    /* tasa de conversión */ "",
                      0);
            ret = AddMessageField(
                    /* decimales de la moneda */ "",
                      0);
            ret = SendSerialMessage();
            do
            {
                ret = GetCommunicationState();
            }
            while (ret == 2);
            return GetLastCommError() == 0;
        }

        //Cerrar la factura
        //Retorna 0 si el cierre se hizo sin errores, el codigo de error si no
        private Int32 CerrarCF()
        {
            //Limpia el buffer de la dll
            PurgeMessage();
            Int32 ret;
            //Prepara los strings
            String campo1;
            Char[] campo1Ch =
            {
                '\n',
                Convert.ToChar(0x06)
            };
            campo1 = new String(campo1Ch);
            String campo2;
            Char[] campo2Ch = 
            { 
                Convert.ToChar(0),
                Convert.ToChar(0x01)
            };
            campo2 = new String(campo2Ch);
            ret = AddMessageField(campo1, 2);
            ret = AddMessageField(campo2, 2);
            // Closing sends three type/message pairs with empty messages, one for each type 1 to
            // 3, so the footer lines stay blank.
            ret = AddMessageField(
                    /* Tipo*/
                    "1", 1);
            ret = AddMessageField(
                    /* Mensaje */
                    "", 0);
            ret = AddMessageField(
                    /* Tipo*/
                    "2", 1);
            ret = AddMessageField(
                    /* Mensaje */
                    "", 0);
            ret = AddMessageField(
                    /* Tipo*/
                    "3", 1);
            ret = AddMessageField(
                    /* Mensaje */
                    "", 0);
            ret = SendSerialMessage();
            do
            {
                ret = GetCommunicationState();
            }
            while (ret == 2);
            return GetLastCommError();
        }

        //Información del cierre Z, AKA los totales
        //Retorna un string de la información indicada
        private String ObtenerInformacionCF(TipoInformacion valor)
        {
            Int32 ret ;
            //Usado para obtener el tamaño de los mensajes que es imposible saber
            Int32 sTamRespuesta = 0;
            //El array donde se almacenarán los mensajes internamente
            Byte[] respuesta = new Byte[0xC8];
            //Limpia el buffer de la impresora
            PurgeMessage();
            //Prepara los strings
            String campo1 ;
            Char[] campo1Ch =
             {
               Convert.ToChar(0x08),
               Convert.ToChar( 0x0a)
            };
            campo1 = new String(campo1Ch);
            String campo2;
            Char[] campo2Ch = 
            { 
                Convert.ToChar(0),
                Convert.ToChar(0)
            };
            campo2 = new String(campo2Ch);
            ret = AddMessageField(campo1, 2);
            ret = AddMessageField(campo2, 2);
            ret = SendSerialMessage();
            do
            {
                ret = GetCommunicationState();
            }
            while (ret == 2);
            //Posiciones de la información
            String[] sDecodifica = new String[17];
            // Only fields 5 to 14 are read, filling indexes 0 to 9 of the 17-slot array, so the
            // enum values 0 to 9 (up to TotalITBISVentaConsumidorFinal) are the only ones that
            // return text; higher values return null.
            for (int intRecorrido = 0; intRecorrido < 10; intRecorrido++)
            {
                ret = GetMessageField(respuesta, ref sTamRespuesta, intRecorrido + 5);
                // sTamRespuesta is the length reported for this field, and the buffer is reused
                // between fields, so only the first sTamRespuesta bytes belong to the current
                // field.
                sDecodifica[intRecorrido] = System.Text.Encoding.ASCII.GetString(respuesta).Substring(0, sTamRespuesta);
            }
            //Retorna el valor solicitado
            return sDecodifica[(int)valor];
        }

        //Obtener el serial de la impresora
        //Retorna un string con el serial de la impresora
        private String ObtenerSerial()
        {
            Int32 ret ;
            Int32 sTamRespuesta = 0;
            Byte[] respuesta = new Byte[0xC8];
            PurgeMessage();
            //Prepara los strings
            String campo1 ;
            Char[] campo1Ch =
             {
               Convert.ToChar(0x04),
               Convert.ToChar( 0x02)
            };
            campo1 = new String(campo1Ch);
            String campo2;
            Char[] campo2Ch = 
            { 
                Convert.ToChar(0),
                Convert.ToChar(0)
            };
            campo2 = new String(campo2Ch);
            ret = AddMessageField(campo1, 2);
            ret = AddMessageField(campo2, 2);
            ret = SendSerialMessage();
            do
            {
                ret = GetCommunicationState();
            }
            while (ret == 2);
            // The serial number is read from answer field 5; it is not checked against
            // GetLastCommError, so a failed exchange gives whatever length the DLL reports.
            ret = GetMessageField(respuesta, ref sTamRespuesta, 5);
            String sDecodifica ;
            sDecodifica = System.Text.Encoding.ASCII.GetString(respuesta).Substring(0, sTamRespuesta);
            return sDecodifica;
        }

        //Imprime/reimprime reporte X o Z
        //commandX: 8 Reporte X, 2 reporte Z
        //commandY: 5 Sí se desea agrupar reportes en 1 solo, 1 sí no
        //commnadExX: CommandX sólo sí se desea reporte X(Individual)
        //commandExY: CommandY sólo sí se desea reporte X(Individual)
        //Retorna 0 sí la impresion tuvo exito, cualquier otro valor sí no
        private int Reporte(int commandX, int commandY, int commandExX, int commandExY)
        {
            PurgeMessage();
            Int32 ret;
            //Prepara los strings
            String campo1 ;
            Char[] campo1Ch =
            {
                Convert.ToChar(commandX),
                Convert.ToChar(commandY)
            };
            campo1 = new String(campo1Ch);
            String campo2;
            Char[] campo2Ch = 
            { 
                Convert.ToChar(commandExX),
                Convert.ToChar(commandExY)
            };
            campo2 = new String(campo2Ch);
            ret = AddMessageField(campo1, 2);
            ret = AddMessageField(campo2, 2);
            ret = SendSerialMessage();
            do
            {
                ret = GetCommunicationState();
            }
            while (ret == 2);
            return GetLastCommError();
        }

        public override bool PermiteDescRenglon()
        {
            return true;
        }

        public override bool PermiteDescGlobal()
        {
            return true;
        }

        public override short TipoComentarioRenglon()
        {
            return 3;
        }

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
            return true;
        }

        public override int DecimalesCantidad()
        {
            return 3;
        }

        #endregion

        #region constantes

        /// <summary>
        /// The member order must match the order of the answer fields starting at field 5 of the
        /// information command, because ObtenerInformacionCF indexes by the numeric value.
        /// </summary>
        public enum TipoInformacion
        {
            FechaAperturaJornadaFiscal,
            HoraAperturaJornadaFiscal,
            NumeroCierreZ,
            NumDocumentosVenta,
            NumDocumentosNoVenta,
            NumDocumentosCancelados,
            NIFPrimerDocumentoVenta,
            NIFUltimoDocumentoVenta,
            TotalVentaConsumidorFinal,
            TotalITBISVentaConsumidorFinal,
            TotalVentaCreditoFiscal,
            TotalITIBSVentaCreditoFiscal,
            TotalNotaCreditoCreditoFiscal,
            TotalITIBSNotaCreditoCreditoFiscal,
            TotalDescuentos,
            TotalRecargos,
        }
      

        #endregion
        public override string TotalFactEnCurso()
        {
            return "";
        }
    }
}
