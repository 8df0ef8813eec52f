using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;


namespace Impresora
{
    public partial class Quorion : Impresora
    {
        //Parámetros
        //cmd Parámetro de 2 dígitos definiendo el comando a ejecutar por la impresora.
        //trama, Parámetro que nos permitirá enviar todos los parámetros necesarios para ejecutar el comando elegido.
        string comando;
        /// <summary>
        /// Every command passes through this entry point as a short code plus a ';'-separated field
        /// string.
        /// </summary>
        [DllImport("quorion.dll")]
        static public extern unsafe int SendCommand(string cmd, byte* trama);//permite enviar los comandos

        [DllImport("quorion.dll")]
        static public extern int OpenComPort(int port, int baudrate); //para configurar por puerto

        [DllImport("quorion.dll")]
        static public extern int CloseComPort();//para cerrar el puerto

        [DllImport("quorion.dll")]
        static public extern int OpenIPPort(int ip0, int ip1, int ip2, int ip3, int reg);// para configurar por IP

        [DllImport("quorion.dll")]
        static public extern int CloseIPPort();//para cerrar el puerto iP

        [DllImport("quorion.dll")]
        static public extern unsafe int GetVer(byte* ver);//permite recuperar información sobre la dll , aunqie no lo estamos usando

        //Envía el comando (los 2 primeros caracteres) con su trama en un buffer de la pila, donde la dll deja la respuesta.
        private unsafe int SendCommandStackalloc(string cmd, out string respuesta)
        {
            byte[] parametros = System.Text.Encoding.Default.GetBytes(cmd.Length > 2 ? cmd.Substring(cmd[2] == ';' ? 3 : 2) : "");
            byte* trama = stackalloc byte[parametros.Length + 1024];
            Marshal.Copy(parametros, 0, (IntPtr)trama, parametros.Length);
            trama[parametros.Length] = 0;
            int cod = SendCommand(cmd.Substring(0, 2), trama);
            respuesta = Marshal.PtrToStringAnsi((IntPtr)trama);
            return cod;
        }

        /// <summary>
        /// This holds only the result of the most recent OpenIPPort call, because the close result
        /// is overwritten right away.
        /// </summary>
        private Int32 statusPuerto = 0;//si es cero hace conexion si es -1 no

        //Dirección IP de la impresora: la clave "QuorionIP" del archivo de configuración del programa, o 192.168.0.10.
        private static readonly int[] ip = Array.ConvertAll((System.Configuration.ConfigurationManager.AppSettings["QuorionIP"] ?? "192.168.0.10").Split('.'), int.Parse);

        //Constructor que pide cargar la impresora
        public Quorion()
        {
            //se cierra la conexión anterior
            statusPuerto = CloseIPPort();
            //se abre la conexión por ip (el puerto es dinámico y puede cambiar)
            statusPuerto = OpenIPPort(ip[0], ip[1], ip[2], ip[3], 1);

        }

        //Constructor que pide cargar la impresora con un puerto específico.
        public Quorion(string puerto)
            //Se utiliza el mismo código al momento de instanciar.
        {
            //se cierra la conexión anterior
            statusPuerto = CloseIPPort();
            //se abre la conexión por ip (el puerto es dinámico y puede cambiar)
            statusPuerto = OpenIPPort(ip[0], ip[1], ip[2], ip[3], 1);
        }

        //Retorna un string con el comando para imprimir.
        public string FormatearCadena(string cadena, bool esUltimaLinea)
        {
            // The last field of a command takes no trailing separator, so only the final call in a
            // chain passes true. For example, "RIF: 1" followed by "Nombre: A" gives "RIF:
            // 1";"Nombre: A".
            if (esUltimaLinea)
                return string.Format("\"{0}\"", cadena);
                return string.Format("\"{0}\"{1}", cadena, ";");
        }

        //Retorna un string con el comando para imprimir.
        public string FormatearCadena(decimal cantidad, bool esUltimaLinea)
        {
            // Amounts go to the printer as whole hundredths, and anything past the second decimal
            // is dropped, not rounded. For example, 12.345 becomes 1234 and 10 becomes 1000.
            if (esUltimaLinea)
                return string.Format("{0}", (int)(decimal.Truncate(cantidad * 100)));
            return String.Format("{0}", (int)(decimal.Truncate((cantidad * 100)))) + ";";
        }

        //Recibe un valor, lo convierte a tipo decimal y retorna la posición respectiva del impuesto.
        public string devolverTasa(string tasa)
        {
            decimal tasa1;

            // Any text that does not parse as a decimal, and any rate not listed below, falls into
            // slot 4. Parsing follows the current culture, so "16", "16.00" and "16,00" may differ
            // in whether they reach slot 1.
            if (decimal.TryParse(tasa, out tasa1) == true)
            {
                if (tasa1 == 12 || tasa1 == 16)
                    return "1";
                else if (tasa1 == 8 || tasa1 == 9)
                    return "2";
                else if (tasa1 == 7 || tasa1 == 22)
                    return "3";
                else
                    return "4";
            }
            else
                return "4";
        }

        public override string Modelo()
        {
            return "QPrint MF";
        }

        public override string Modelo2()
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// F3;1 asks for a Z report. ReporteX adds a third field of 1 to ask for an X report
        /// instead.
        /// </summary>
        public override bool ReporteZ()
        {
            string respuesta = "";


            int cod;

            string comando;

            comando = "F3;1"; //Indica que se imprimirá un reporte Z.


            unsafe
            {
                cod = SendCommandStackalloc(comando, out respuesta); // Respuesta del comando.
                if (cod == 0)
                    return true;
                else
                    return false;
            }

        }

        public override bool ReporteX()
        {
            string respuesta = "";


            int cod;

            string comando;

            comando = "F3;1;1";  // Indica que se imprimirá un reporte X.


            unsafe
            {
                cod = SendCommandStackalloc(comando, out respuesta); // Respuesta del comando.
                if (cod == 0)
                    return true;
                else
                    return false;
            }


        }


        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit)
        {
            string respuesta = "";

            int cod;
            // The header fields are sent in this order, and only the last one, N.Fact, goes
            // without a trailing separator.
            comando = "F2;1;0;3;" + FormatearCadena("RIF: " + rif.Trim(), false)
                                  + FormatearCadena("Nombre: " + cliente.Trim(), false)
                                  + FormatearCadena("Direccion: " + direccion.Trim(), false)
                                  + FormatearCadena("Telefono: " + telefono.Trim(), false)
                                  + FormatearCadena("N.Fact: " + Nfact_profit.Trim(), true);

            cod = SendCommandStackalloc(comando, out respuesta); // Respuesta del comando.

            if (cod == 0)
                return true;
            else
                return false;
        }

        //Emitir encabezado de factura recibida por los planes de Afinidad
        public override bool EncabezadoFactura(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string tipo, string ncf, string exonerado)
        {
            // This overload sends nothing and always reports success.
            return true;
        }

        //Emitir renglones de factura
        public override bool RenglonesFactura(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, decimal montoDescuento, Dictionary<string, string> ComandoAux)
        {
            bool resp = false;


            string respuesta = "";


            int cod;

            // The price text already ends in ";", so the tax slot follows it directly and the
            // quantity goes with up to two decimals and a dot. For example, "Cafe" at 1.50, rate
            // "16" and quantity 2.7 gives F2;3;"Cafe";150;1;2.7. Descriptions longer than 25
            // characters are cut to 25.
            comando = "F2;3;" + FormatearCadena((descripcion.Length > 25 ? descripcion.Substring(0, 25) : descripcion), false) + FormatearCadena(precio, false).ToString() + devolverTasa(tasa) + ";" + cantidad.ToString("0.##", System.Globalization.CultureInfo.InvariantCulture);

            cod = SendCommandStackalloc(comando, out respuesta); // Respuesta del comando.
            if (cod == 0)
                resp = true;
            else
                resp = false;

            //Descuentos por línea
            if (descuento > 0)
            {
                // A line discount is sent as a separate command right after its item, so the order
                // of the two sends matters. For example, a 10% discount gives the text
                // F2;6;;1;Descuento % - ;1000;;46.
                comando = "F2;6;;" + 1 + ";" + "Descuento % - " + ";" + FormatearCadena(descuento, false) + ";" + 46;
                cod = SendCommandStackalloc(comando, out respuesta);
                if (cod == 0 && resp)
                    resp = true;
                else
                    resp = false;
            }

            // The return value is true only when the item command and, if sent, the discount
            // command both succeed.
            if (resp)
                return true;
            else
                return false;
        }


        //Imprimir descuentos y recargos globales de factura
        public override bool CierreFacturaParcial3085(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);

        }

        public override bool CierreFacturaParcial(decimal descuento, decimal recargo, decimal montoDdescuento, decimal montoRecargo)
        {
            return CierreFacturaParcialInterno(descuento, recargo, montoDdescuento, montoRecargo, string.Empty);
        }

        public override bool CierreFacturaParcialInterno(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo, string MensajeFooter)
        {
            bool resp = false; string respuesta = ""; int cod;

            // F2;4 is sent before any global discount or surcharge, so those are applied after it
            // at document level.
            comando = "F2;4";

            cod = SendCommandStackalloc(comando, out respuesta); // Respuesta del comando.
            if (cod == 0)
                resp = true;
            else
                resp = false;

            if (descuento > 0)
            {
                // Type 1 with code 567 is used for the global discount. The percentage is sent in
                // hundredths, so 5% gives 500.
                comando = "F2;6;;" + 1 + ";" + "Descuento Global % - " + ";" + FormatearCadena(descuento, false) + ";" + 567; //567 es a nivel de documento
                cod = SendCommandStackalloc(comando, out respuesta);
                if (cod == 0)
                    resp = true;
                else
                    resp = false;
            }


            if (recargo > 0)
            {
                // Type 2 with code 2567 is used for the global surcharge. It is sent after the
                // discount when both are above zero.
                comando = "F2;6;;" + 2 + ";" + "Recargo Global % - " + ";" + FormatearCadena(recargo, false) + ";" + 2567;//2567 es a nivel de documento
                cod = SendCommandStackalloc(comando, out respuesta);
                if (cod == 0)
                    resp = true;
                else
                    resp = false;
            }


            // As with the lines, the return value reflects only the last of up to three commands
            // sent.
            if (resp)
                return true;
            else
                return false;


        }

        //Método para cerrar la factura.
        public override int CierreFacturaFinal(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto, decimal totalPag, Dictionary<string, decimal> formPago)
        {
            // The paid total is sent in hundredths, followed by the payment type and two empty
            // fields. For example, 25.99 with type 1 gives F2;2;2599;1;;. The other parameters and
            // formPago are not placed in the command.
            comando = "F2;2;" + FormatearCadena(totalPag, false) + tipo + ";" + ";";

            string respuesta = "";


            int cod;
            cod = SendCommandStackalloc(comando, out respuesta);

            if (cod == 0)
            {
                // This returns 1 for success and 0 for failure, unlike the bool results of the
                // other steps.
                return 1;
            }
            else
            {
                return 0;
            }
        }


        //Encabezado de la devolución
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol)
        {
            string respuesta = "";

            int cod;
            // A refund header uses F2;12 in place of F2;1 and carries the affected invoice data.
            // Telefono is the last field, so it alone takes no trailing separator.
            comando = "F2;12;0;3;" + FormatearCadena("RIF: " + rif.Trim(), false)
                                  + FormatearCadena("Nombre: " + cliente.Trim(), false)
                                  + FormatearCadena("Factura Afectada: " + Nfact_profit.Trim(), false)
                                  + FormatearCadena("Fecha factura: " + fechafact.Trim(), false)
                                  + FormatearCadena("Serial: " + serial.Trim(), false)
                                  + FormatearCadena("Num. Devolucion: " + Ndevol.Trim(), false)
                                  + FormatearCadena("Direccion: " + direccion.Trim(), false)
                                  + FormatearCadena("Telefono: " + telefono.Trim(), true);


            cod = SendCommandStackalloc(comando, out respuesta); // Respuesta del comando.

            if (cod == 0)
                return true;
            else
                return false;
        }


        //Encabezado de la devolución llamado desde los planes de Afinidad
        public override bool EncabezadoDevolucion(string cliente, string rif, string direccion, string telefono, string Nfact_profit, string fechafact, string serial, string Ndevol, string tipo, string ncf, string ncf_afec, string exonerado, string Nfac_afec)
        {
            // This overload sends nothing and always reports success.
            return true;
        }

        //Método para enviar los renglones de la devolución.
        public override bool RenglonesDevolucion(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento, Dictionary<string, string> ComandoAux)
        {
            bool resp = false;


            string respuesta = "";


            int cod;

            // Refund lines use the same F2;3 command and field layout as invoice lines, with price
            // in hundredths and quantity with up to two decimals.
            comando = "F2;3;" + FormatearCadena((descripcion.Length > 25 ? descripcion.Substring(0, 25) : descripcion), false) + FormatearCadena(precio, false).ToString() + devolverTasa(tasa)   + ";" + cantidad.ToString("0.##", System.Globalization.CultureInfo.InvariantCulture);

            cod = SendCommandStackalloc(comando, out respuesta); // Respuesta del comando.
            if (cod == 0)
                resp = true;
            else
                resp = false;

            if (descuento > 0)
            {
                comando = "F2;6;;" + 1 + ";" + "Descuento % - " + ";" + FormatearCadena(descuento, false) + ";" + 46;
                cod = SendCommandStackalloc(comando, out respuesta);
                if (cod == 0)
                    resp = true;
                else
                    resp = false;
            }

            // Only the last command sent decides the result here as well.
            if (resp)
                return true;
            else
                return false;

        }


        //Método para cerrar la Devolución.
        public override bool CierreDevolucionParcial(decimal descuento, decimal recargo, decimal montoDescuento, decimal montoRecargo)
        {
            bool resp = false; string respuesta = ""; int cod;

            comando = "F2;4";

            cod = SendCommandStackalloc(comando, out respuesta); // Respuesta del comando.
            if (cod == 0)
                resp = true;
            else
                resp = false;

            if (descuento > 0)
            {
                comando = "F2;6;;" + 1 + ";" + "Descuento Global % - " + ";" + FormatearCadena(descuento, false) + ";" + 567; //567 es a nivel de documento
                cod = SendCommandStackalloc(comando, out respuesta);
                if (cod == 0)
                    resp = true;
                else
                    resp = false;
            }


            if (recargo > 0)
            {
                comando = "F2;6;;" + 2 + ";" + "Recargo Global % - " + ";" + FormatearCadena(recargo, false) + ";" + 2567;//2567 es a nivel de documento
                cod = SendCommandStackalloc(comando, out respuesta);
                if (cod == 0)
                    resp = true;
                else
                    resp = false;
            }

            if (resp)
                return true;
            else
                return false;
        }


        //Método para el cierre de la devolución.
        public override bool CierreDevolucion(int tipo, string telef, string direc, string vendedor, string turno, string num_fac, string caja, string sucursal, string cajero, string totalItems, string vuelto)
        {
            // F2;13 closes the refund. None of the method's parameters are sent.
            comando = "F2;13";

            string respuesta = "";


            int cod;
            cod = SendCommandStackalloc(comando, out respuesta); // Respuesta del comando.
            if (cod == 0)
                return true;
            else
                return false;
        }


        //Método que permite el envío de cantidades que no están manejando otros métodos
        public override bool DevuelveRenglon(string tasa, decimal cantidad, decimal precio, string descripcion, string codigo, decimal descuento)
        {
            // The command is fixed, so none of the line data passed in reaches the printer.
            comando = "F2;5;2";

            string respuesta = "";


            int cod;
            cod = SendCommandStackalloc(comando, out respuesta); // Respuesta del comando.
            if (cod == 0)
                return true;
            else
                return false;
        }

        public override bool AnularFactura()
        {
            comando = "F2;5;4";

            string respuesta = "";


            int cod;
            cod = SendCommandStackalloc(comando, out respuesta); // Respuesta del comando.
            if (cod == 0)
                return true;
            else
                return false;
        }

        public override bool AbreDocumentoNOFiscal()
        {
            comando = "F1;1";

            string respuesta = "";


            int cod;
            cod = SendCommandStackalloc(comando, out respuesta); // Respuesta del comando.
            if (cod == 0)
                return true;
            else
                return false;

        }

        public override bool RenglonDocumentoNOFiscal(string linea)
        {
            // The line is quoted and sent as the only field, so it takes no trailing separator.
            comando = "F1;3;" + FormatearCadena(linea, true);

            string respuesta = "";


            int cod;
            cod = SendCommandStackalloc(comando, out respuesta); // Respuesta del comando.
            if (cod == 0)
                return true;
            else
                return false;
        }

        public override bool CierreDocumentoNOFiscal(string linea)
        {
            comando = "F1;2";

            string respuesta = "";


            int cod;
            cod = SendCommandStackalloc(comando, out respuesta); // Respuesta del comando.
            if (cod == 0)
                return true;
            else
                return false;
        }



        public override string UltimoZ()
        {
            string respuesta = "";

            int comando;
            unsafe
            {


                comando = SendCommandStackalloc("F0;3", out respuesta);
                if (comando == 0)
                    return respuesta.Split('|')[22]; //El 22 corresponde a que el reporte de estado de la impresora viene en ese orden
                else
                    return "";
            }

        }


        //Método que permite devolver la útlima factura.
        public override string UltimaFactura()
        {
            string respuesta = "";

            int comando;
            unsafe
            {

                comando = SendCommandStackalloc("F0;3", out respuesta);
                if (comando == 0)
                    return respuesta.Split('|')[21]; //El 21 corresponde a que el reporte de estado de la impresora viene en ese orden
                else
                    return "";
            }


        }

        public override string UltimaNC()
        {
            string respuesta = "";

            int comando;


            unsafe
            {

                comando = SendCommandStackalloc("F0;3", out respuesta);
                if (comando == 0)
                    return respuesta.Split('|')[20]; //El 20 corresponde a que el reporte de estado de la impresora viene en ese orden
                else
                    return "";
            }


        }

        //para obtener el numero de serial de la impresora
        public override string SerialImpre()
        {
            string respuesta = "";

            int comando;


            unsafe
            {

                comando = SendCommandStackalloc("F0;3", out respuesta);
                if (comando == 0)
                    return respuesta.Split('|')[17]; //El 17 corresponde a que el reporte de estado de la impresora viene en ese orden
                else
                    return "";
            }


        }

        //para verificar que el puerto esta conectado y se puede imprimir y que la impresora esta encendida y funcionando bien
        public override bool ProbarConexion()
        {
            string respuesta = "";

            int comando;


            unsafe
            {

                // A bare F0 is used only for its result code, and its reply is not read.
                comando = SendCommandStackalloc("F0", out respuesta);
                if (comando == 0)
                    return true;
                else
                    return false;
            }
        }

        public override bool AbrirGaveta()
        {
            // No command is sent, and the result is always true.
            return true;
        }


        //Método que permite el envío de los comentarios.
        public override bool RenglonesComentario(string linea)
        {

            string respuesta1 = "";
            // The result of storing the text is not checked. Success depends only on the U5
            // command that follows it.
            SendCommandStackalloc("U4000;1;" + FormatearCadena(linea, true), out respuesta1);

            string respuesta = "";


            int cod;
            cod = SendCommandStackalloc("U5;4001;", out respuesta); // Respuesta del comando.
            if (cod == 0)
                return true;
            else
                return false;

        }

        //Para imprimir un comentario al final de la factura
        public override void imprimeComentarioFinal(string comentario, string vendedor, string turno, string num_fac, string caja, string sucursal, string supervisor, string items)
        {

        }

        public override bool LimpiaBuffer()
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

        public override bool ErrorEstatus()
        {
            // This always reports no status error.
            return false;
        }

        public override short TipoComentarioRenglon()
        {
            return 1;
        }


        //Método para Reimprimir la última factura
        public override bool ReimprimirFactura(string sNumeroFiscal)
        {
            // Reprinting is never attempted, so this always returns false.
            return false;
        }

        public override bool ReimprimirNotaDeCredito(string sNumeroFiscal)
        {
            return false;
        }

        public override bool ManejaComentario()
        {
            return false;
        }

        public override bool ManejaComentarioFinal()
        {
            return false;
        }


        //Permite saber si la impresora soporta recargos globales.
        public override bool PermiteRecargoGlobal()
        {
            return true;
        }


        //Permite saber si la impresora soporta descuentos por renglón.
        public override bool PermiteDescRenglon()
        {
            return true;
        }

        //Permite saber si la impresora soporta descuentos globales.
        public override bool PermiteDescGlobal()
        {
            return true;
        }

        //Permite saber si la impresora soporta la función de devoluciones parciales.
        public override bool CapacidadDevuelveRparcial()
        {
            return false;
        }

        public override bool ReimprimeFactura()
        {
            return false;
        }

        public override bool ReimprimeNotaDeCredito()
        {
            return false;
        }
        //Permite saber si la impresora soporta descuentos del 100% por renglón.
        public override bool Permite100x100DescRenglon()
        {
            return false;
        }

        //Controla la exactitud del valor máximo de exactitud de cantidad
        public override int DecimalesCantidad()
        {
            // Line quantities are sent with up to two decimals.
            return 2;
        }

        //Suministra la información del total de la factura en curso.
        public override string TotalFactEnCurso()
        {
            // This always returns an empty string.
            return "";
        }
    }
}
