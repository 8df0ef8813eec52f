/*
 * Reads logging and product settings from the application's appSettings on every property access,
 * nothing cached, and supplies a default when a key is absent. The three log-type properties turn
 * a numeric setting into the matching TipoLog enum.
 */
using System;
using System.Configuration;

namespace Drarara.Base.DefinicionError
{
    public static class Configuracion
    {
        public static Boolean Logger
        {
            get
            {
                // Only the exact string "1" enables logging, so a missing key, "true" or " 1" all
                // give false.
                if (ConfigurationManager.AppSettings["Logger"] == "1")
                {
                    return true;
                }

                return false;
            }
        }

        public static string NombreProducto
        {
            get
            {
                if (string.IsNullOrEmpty(ConfigurationManager.AppSettings["NombreProducto"]))
                {
                    return "DrararaFramework";
                }

                return ConfigurationManager.AppSettings["NombreProducto"];
            }
        }

        public static string UbicacionLogTxt
        {
            get
            {
                if (string.IsNullOrEmpty(ConfigurationManager.AppSettings["UbicacionLogTxt"]))
                {
                    // When RelativeSearchPath is null the concatenation treats it as empty,
                    // leaving just the base directory.
                    return AppDomain.CurrentDomain.BaseDirectory + AppDomain.CurrentDomain.RelativeSearchPath;
                }

                return ConfigurationManager.AppSettings["UbicacionLogTxt"];
            }
        }

        public static TipoLogError EtipoLogError
        {
            // A missing key defaults to "2" (Disco); a non-numeric value makes int.Parse throw
            // FormatException, and a number such as "7" is cast unchecked into an unnamed enum
            // value.
            get { return (TipoLogError) int.Parse(ConfigurationManager.AppSettings["Error"] ?? "2"); }
        }

        public static TipoLogInfo EtipoLogInfo
        {
            // Same parsing and default as EtipoLogError, read from the "Informacion" key.
            get { return (TipoLogInfo) int.Parse(ConfigurationManager.AppSettings["Informacion"] ?? "2"); }
        }

        public static TipoLogWarning EtipoLogWarning
        {
            // Same parsing and default as EtipoLogError, read from the "Advertencia" key.
            get { return (TipoLogWarning) int.Parse(ConfigurationManager.AppSettings["Advertencia"] ?? "2"); }
        }
    }
}
