/*
 * Declares the enums and interface describing an error's source application, layer and
 * per-severity log destination, which Configuracion parses from settings.
 */
#pragma warning disable 1591

namespace Drarara.Base.DefinicionError
{
    public enum Aplicacion
    {
        Ninguno = 0,
        /// <summary>
        /// Contabilidad and Nomina take 2 and 3 by implicit increment.
        /// </summary>
        Administrativo = 1,
        Contabilidad,
        Nomina
    }

    public enum Capa
    {
        BusinessObjects = 1,
        Data = 2,
        BusinessObjectsRules = 3,
        Service = 4,
        UIPC = 5
    }

    public interface IDrararaBaseExcepcion
    {
        Aplicacion EAplicacion { get; }
        Capa ECapa { get; }
        int EventId { get; set; }
        Interna ExcepcionInterna { get; }
        string IdEtiqueta { get; set; }
        string Mensaje { get; }
        string PilaLlamada { get; set; }
    }

    public enum TipoLogError
    {
        Desactivado = 0,
        /// <summary>
        /// EventLog and TextFile alias 1 and 2, so a parsed 2 equals both Disco and TextFile and
        /// ToString may return either name.
        /// </summary>
        EventLog = LogWindows, TextFile = Disco,
        LogWindows = 1, //Visor de eventos
        Disco = 2 //Disco
    }

    public enum TipoLogInfo
    {
        Desactivado = 0,
        /// <summary>
        /// Same aliasing as TipoLogError: EventLog equals LogWindows and TextFile equals Disco.
        /// </summary>
        EventLog = LogWindows, TextFile = Disco,
        LogWindows = 1, //Visor de eventos
        Disco = 2 //Disco
    }

    public enum TipoLogWarning
    {
        Desactivado = 0,
        EventLog = LogWindows, TextFile = Disco,
        LogWindows = 1, //Visor de eventos
        Disco = 2 //Disco
    }
}
