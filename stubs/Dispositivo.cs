// Stand-in helper shared by the managed device stand-ins (not a vendor class): the journal of
// received commands and the small state file with the device counters, in the same files and
// format as stubs/native/dispositivo.c.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Stubs
{
    public static class Dispositivo
    {
        public static string RutaDiario
        {
            get
            {
                string ruta = Environment.GetEnvironmentVariable("DIARIO_DISPOSITIVO");
                return string.IsNullOrEmpty(ruta) ? "dispositivo.log" : ruta;
            }
        }

        private static string RutaEstado
        {
            get { return RutaDiario + ".estado"; }
        }

        /// <summary>Appends one line "dispositivo: texto" to the journal.</summary>
        public static void Diario(string dispositivo, string texto)
        {
            File.AppendAllText(RutaDiario, dispositivo + ": " + texto + "\n");
        }

        /// <summary>Reads a counter of the state file; def when it is absent.</summary>
        public static long Leer(string clave, long def)
        {
            long valor = def;
            if (File.Exists(RutaEstado))
                foreach (string linea in File.ReadAllLines(RutaEstado))
                    if (linea.StartsWith(clave + "="))
                        valor = long.Parse(linea.Substring(clave.Length + 1));
            return valor;
        }

        public static void Guardar(string clave, long valor)
        {
            List<string> lineas = File.Exists(RutaEstado)
                ? File.ReadAllLines(RutaEstado).Where(l => !l.StartsWith(clave + "=")).ToList()
                : new List<string>();
            lineas.Add(clave + "=" + valor);
            File.WriteAllLines(RutaEstado, lineas);
        }

        /// <summary>Adds delta to a counter and returns the new value.</summary>
        public static long Sumar(string clave, long delta)
        {
            long valor = Leer(clave, 0) + delta;
            Guardar(clave, valor);
            return valor;
        }
    }
}
