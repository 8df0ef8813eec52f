/*
 * Sends an exception, or an IDrararaBaseExcepcion, to the Windows event log or to a text file,
 * depending on global settings in Configuracion. The public Guardar overloads only work out the
 * layer (Capa) argument and then call one of the two private Guardar methods. Those methods check
 * Configuracion.Logger first, then choose the destination from the entry type and that type's
 * setting. The static UbicacionArchivoLog is set just before each text-file write and is read by
 * ValidarUbicacionArchivo to build the path. If writing to the event log throws, the exception
 * that was thrown is written to the text file instead.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using Drarara.Base.DefinicionError;

namespace Drarara.Base.Logger
{
    public sealed class Mensaje
    {
        /// <summary>
        /// Static, so every caller shares it. ValidarUbicacionArchivo appends the file name to it,
        /// and it is assigned only on the TextFile branches below.
        /// </summary>
        private static string UbicacionArchivoLog { get; set; }

        /// <summary>
        /// Takes the layer from the exception's own ECapa and forwards to the private
        /// IDrararaBaseExcepcion overload, so the event ID and the application and layer fields are
        /// kept.
        /// </summary>
        public static void Guardar(IDrararaBaseExcepcion error, EventLogEntryType tipoMensaje)
        {
            Guardar(error, error.ECapa, tipoMensaje);
        }

        /// <summary>
        /// Reorders the arguments so that the call resolves to the private Exception overload,
        /// using the layer the caller supplied.
        /// </summary>
        public static void Guardar(Exception error, EventLogEntryType tipoMensaje, Capa eCapa)
        {
            Guardar(error, eCapa, tipoMensaje);
        }

        public static void Guardar(Exception error, EventLogEntryType tipoMensaje, short eCapa)
        {
            // Enum.ToObject converts any short, including one with no matching Capa member. Such a
            // value's ToString is just the number, so 99 would become the event source name "99".
            Guardar(error, (Drarara.Base.DefinicionError.Capa)Enum.ToObject(typeof(Drarara.Base.DefinicionError.Capa), eCapa), tipoMensaje);
        }

        private static void Guardar(Exception error, Capa ecapa, EventLogEntryType tipoMensaje)
        {
            // Master switch: when Logger is false, nothing is written whatever the per-type
            // settings say.
            if (Configuracion.Logger == false)
                return;

            // Only Error, Information and Warning have cases. Any other EventLogEntryType matches
            // no case, so nothing is logged for it.
            switch (tipoMensaje)
            {
                case EventLogEntryType.Error:
                    // The per-type setting chooses Desactivado, EventLog or TextFile. For
                    // EventLog, the product name is the log name and the layer name is the event
                    // source.
                    switch (Configuracion.EtipoLogError)
                    {
                        case TipoLogError.Desactivado:
                            break;
                        case TipoLogError.EventLog:
                            GuardarMensajeLog(Configuracion.NombreProducto, ecapa.ToString(), error, tipoMensaje);
                            break;
                        case TipoLogError.TextFile:
                            // The configured directory is copied into the shared field because
                            // ValidarUbicacionArchivo reads the field, not Configuracion.
                            UbicacionArchivoLog = Drarara.Base.DefinicionError.Configuracion.UbicacionLogTxt;
                            GuardarMensajeEnArchivo(error);
                            break;
                    }
                    break;

                case EventLogEntryType.Information:
                    switch (Configuracion.EtipoLogInfo)
                    {
                        case TipoLogInfo.Desactivado:
                            break;
                        case TipoLogInfo.EventLog:
                            GuardarMensajeLog(Configuracion.NombreProducto, ecapa.ToString(), error, tipoMensaje);
                            break;
                        case TipoLogInfo.TextFile:
                            UbicacionArchivoLog = Drarara.Base.DefinicionError.Configuracion.UbicacionLogTxt;
                            GuardarMensajeEnArchivo(error);
                            break;
                    }
                    break;

                case EventLogEntryType.Warning:
                    switch (Configuracion.EtipoLogWarning)
                    {
                        case TipoLogWarning.Desactivado:
                            break;
                        case TipoLogWarning.EventLog:
                            GuardarMensajeLog(Configuracion.NombreProducto, ecapa.ToString(), error, tipoMensaje);
                            break;
                        case TipoLogWarning.TextFile:
                            UbicacionArchivoLog = Drarara.Base.DefinicionError.Configuracion.UbicacionLogTxt;
                            GuardarMensajeEnArchivo(error);
                            break;
                    }
                    break;
            }
        }

        /// <summary>
        /// Same routing as the Exception overload, but the IDrararaBaseExcepcion reaches the
        /// writers unchanged, so its EventId, EAplicacion and ECapa can be recorded.
        /// </summary>
        private static void Guardar(IDrararaBaseExcepcion error, Capa ecapa, EventLogEntryType tipoMensaje)
        {
            if (Configuracion.Logger == false)
                return;

            switch (tipoMensaje)
            {
                case EventLogEntryType.Error:
                    switch (Drarara.Base.DefinicionError.Configuracion.EtipoLogError)
                    {
                        case Drarara.Base.DefinicionError.TipoLogError.Desactivado:
                            break;
                        case Drarara.Base.DefinicionError.TipoLogError.EventLog:
                            GuardarMensajeLog(Drarara.Base.DefinicionError.Configuracion.NombreProducto, ecapa.ToString(), error, tipoMensaje);
                            break;
                        case Drarara.Base.DefinicionError.TipoLogError.TextFile:
                            UbicacionArchivoLog = Drarara.Base.DefinicionError.Configuracion.UbicacionLogTxt;
                            GuardarMensajeEnArchivo(error);
                            break;
                    }
                    break;

                case EventLogEntryType.Information:
                    switch (Drarara.Base.DefinicionError.Configuracion.EtipoLogInfo)
                    {
                        case Drarara.Base.DefinicionError.TipoLogInfo.Desactivado:
                            break;
                        case Drarara.Base.DefinicionError.TipoLogInfo.EventLog:
                            GuardarMensajeLog(Drarara.Base.DefinicionError.Configuracion.NombreProducto, ecapa.ToString(), error, tipoMensaje);
                            break;
                        case Drarara.Base.DefinicionError.TipoLogInfo.TextFile:
                            UbicacionArchivoLog = Drarara.Base.DefinicionError.Configuracion.UbicacionLogTxt;
                            GuardarMensajeEnArchivo(error);
                            break;
                    }
                    break;

                case EventLogEntryType.Warning:
                    switch (Drarara.Base.DefinicionError.Configuracion.EtipoLogWarning)
                    {
                        case Drarara.Base.DefinicionError.TipoLogWarning.Desactivado:
                            break;
                        case Drarara.Base.DefinicionError.TipoLogWarning.EventLog:
                            GuardarMensajeLog(Drarara.Base.DefinicionError.Configuracion.NombreProducto, ecapa.ToString(), error, tipoMensaje);
                            break;
                        case Drarara.Base.DefinicionError.TipoLogWarning.TextFile:
                            UbicacionArchivoLog = Drarara.Base.DefinicionError.Configuracion.UbicacionLogTxt;
                            GuardarMensajeEnArchivo(error);
                            break;
                    }
                    break;
            }
        }

        /// <summary>
        /// Registers the layer name as a source under the product's log if it does not exist yet,
        /// then writes the message. The call stack is appended only when PilaLlamada is non-empty,
        /// and the exception's EventId is passed. For example, Mensaje "No existe" with an empty
        /// PilaLlamada is written as "No existe.".
        /// </summary>
        private static void GuardarMensajeLog(string nombreEvenLog, string nombreOrigen, IDrararaBaseExcepcion error, EventLogEntryType tipo)
        {
            try
            {
                // Creating an event source usually needs administrative rights. Any exception from
                // this check, the creation, or WriteEntry goes to the catch below.
                if (EventLog.SourceExists(nombreOrigen) == false)
                    EventLog.CreateEventSource(nombreOrigen, nombreEvenLog);

                EventLog elog = new EventLog { Source = nombreOrigen, MachineName = Dns.GetHostName() };
                elog.WriteEntry(error.Mensaje + "." + ((string.IsNullOrEmpty(error.PilaLlamada) == false) ? " Pila de Llamada: " + error.PilaLlamada : string.Empty), tipo, error.EventId);
            }
            catch (Exception ex)
            {
                // The text file receives the exception thrown by the event log call; the message
                // that was being logged is not part of that entry.
                GuardarMensajeEnArchivo(ex);
            }
        }

        /// <summary>
        /// Same steps as the overload above, for a plain Exception. No event ID is passed to
        /// WriteEntry.
        /// </summary>
        private static void GuardarMensajeLog(string nombreEvenLog, string nombreOrigen, Exception error, EventLogEntryType tipo)
        {
            try
            {
                if (EventLog.SourceExists(nombreOrigen) == false)
                    EventLog.CreateEventSource(nombreOrigen, nombreEvenLog);

                EventLog elog = new EventLog { Source = nombreOrigen, MachineName = Dns.GetHostName() };
                elog.WriteEntry(error.Message + "." + ((string.IsNullOrEmpty(error.StackTrace) == false) ? " Pila de Llamada: " + error.StackTrace : string.Empty), tipo);
            }
            catch (Exception ex)
            {
                GuardarMensajeEnArchivo(ex);
            }
        }

        /// <summary>
        /// Appends one block per call: date, time, host name, message with optional stack,
        /// application, layer, then a separator line. StreamWriter with append true creates the
        /// file if it is missing.
        /// </summary>
        private static void GuardarMensajeEnArchivo(IDrararaBaseExcepcion error)
        {
            try
            {
                string ruta = ValidarUbicacionArchivo();
                // An empty path means the directory could not be prepared; the entry is then
                // dropped without any signal.
                if (string.IsNullOrEmpty(ruta))
                    return;

                using (StreamWriter sw = new StreamWriter(ruta, true))
                {
                    sw.WriteLine("Fecha\t  : " + DateTime.Today.ToShortDateString());
                    sw.WriteLine("Hora\t\t  : " + DateTime.Now.ToLongTimeString());
                    sw.WriteLine("Equipo\t  : " + Dns.GetHostName());
                    sw.WriteLine("Error\t  : " + error.Mensaje + "." + ((string.IsNullOrEmpty(error.PilaLlamada) == false) ? " Pila de Llamada: " + error.PilaLlamada : string.Empty));
                    sw.WriteLine("Aplicacion : " + error.EAplicacion);
                    sw.WriteLine("Capa       : " + error.ECapa);
                    sw.WriteLine("**-----------------------------------------------------------------------**");
                    sw.Flush();
                    sw.Close();
                }
            }
            catch
            { }
        }

        /// <summary>
        /// Same block as the overload above, minus the application and layer lines, which a plain
        /// Exception does not carry.
        /// </summary>
        private static void GuardarMensajeEnArchivo(Exception error)
        {
            try
            {
                string ruta = ValidarUbicacionArchivo();
                if (string.IsNullOrEmpty(ruta))
                    return;

                using (StreamWriter sw = new StreamWriter(ruta, true))
                {
                    sw.WriteLine("Fecha\t  : " + DateTime.Today.ToShortDateString());
                    sw.WriteLine("Hora\t\t  : " + DateTime.Now.ToLongTimeString());
                    sw.WriteLine("Equipo\t  : " + Dns.GetHostName());
                    sw.WriteLine("Error\t  : " + error.Message + "." + ((string.IsNullOrEmpty(error.StackTrace) == false) ? " Pila de Llamada: " + error.StackTrace : string.Empty));
                    sw.WriteLine("**-----------------------------------------------------------------------**");
                    sw.Flush();
                    sw.Close();
                }
            }
            catch (Exception)
            { }
        }

        /// <summary>
        /// Makes sure the directory in UbicacionArchivoLog exists and returns the file path. If
        /// creation throws, for example on a null or invalid directory, the catch leaves the path
        /// empty, which tells the callers to skip the write.
        /// </summary>
        private static string ValidarUbicacionArchivo()
        {
            string ruta = string.Empty;
            string dirEjecutable = UbicacionArchivoLog;
            try
            {
                if (Directory.Exists(dirEjecutable) == false)
                    Directory.CreateDirectory(dirEjecutable);

                // Plain string concatenation, so the configured directory must end with a
                // separator. "C:\Logs\" gives "C:\Logs\ArchivoLog.txt", while "C:\Logs" gives
                // "C:\LogsArchivoLog.txt".
                ruta = dirEjecutable + "ArchivoLog.txt";
            }
            catch { }

            return ruta;
        }
    }
}
