using System;
using System.Configuration;
using System.Reflection;

namespace PuntoDeVenta.Tests
{
    /// <summary>Changes one appSetting of the test's config file for the length of a call.</summary>
    public static class AjustesDePrueba
    {
        public static void Con(string clave, string valor, Action accion)
        {
            string anterior = ConfigurationManager.AppSettings[clave];
            Escribir(clave, valor);
            try { accion(); }
            finally { Escribir(clave, anterior); }
        }

        private static void Escribir(string clave, string valor)
        {
            var mapa = new ExeConfigurationFileMap { ExeConfigFilename = AppDomain.CurrentDomain.SetupInformation.ConfigurationFile };
            Configuration config = ConfigurationManager.OpenMappedExeConfiguration(mapa, ConfigurationUserLevel.None);
            config.AppSettings.Settings.Remove(clave);
            if (valor != null)
                config.AppSettings.Settings.Add(clave, valor);
            config.Save(ConfigurationSaveMode.Modified);
            ConfigurationManager.RefreshSection("appSettings");
            // Mono's RefreshSection keeps the parsed file: drop it so the next read sees the change.
            object sistema = typeof(ConfigurationManager).GetField("configSystem", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
            FieldInfo cache = sistema.GetType().GetField("cfg", BindingFlags.NonPublic | BindingFlags.Instance);
            if (cache != null)
                cache.SetValue(sistema, null);
        }
    }
}
