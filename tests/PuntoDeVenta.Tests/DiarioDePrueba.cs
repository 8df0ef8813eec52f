/*
 * Gives each test its own temporary folder as the current directory and points DIARIO_DISPOSITIVO
 * at a log file in it. Dispose restores the directory, clears the variable and deletes the folder.
 */
using System;
using System.IO;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace PuntoDeVenta.Tests
{
    /// <summary>
    /// Runs a test in a fresh folder, with the device stand-ins' journal and state there, and
    /// reads back what the stand-ins were sent.
    /// </summary>
    public sealed class DiarioDePrueba : IDisposable
    {
        private readonly string directorioAnterior = Environment.CurrentDirectory;
        public readonly string Carpeta = Path.Combine(Path.GetTempPath(), "pdv-" + Guid.NewGuid().ToString("N"));

        public DiarioDePrueba()
        {
            Directory.CreateDirectory(Carpeta);
            Environment.CurrentDirectory = Carpeta;
            Environment.SetEnvironmentVariable("DIARIO_DISPOSITIVO", Path.Combine(Carpeta, "dispositivo.log"));
        }

        public string[] Lineas
        {
            // An empty array when nothing has been journaled yet.
            get { return File.Exists(Stubs.Dispositivo.RutaDiario) ? File.ReadAllLines(Stubs.Dispositivo.RutaDiario) : new string[0]; }
        }

        public string Texto
        {
            get { return string.Join("\n", Lineas); }
        }

        public void Dispose()
        {
            Environment.CurrentDirectory = directorioAnterior;
            Environment.SetEnvironmentVariable("DIARIO_DISPOSITIVO", null);
            // A folder that cannot be deleted is left behind rather than failing the test.
            try { Directory.Delete(Carpeta, true); } catch (IOException) { }
        }
    }
}
