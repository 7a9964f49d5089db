using System.Configuration;
using System.Reflection;

namespace GarbeRen.Revit
{
    /// <summary>
    /// The add-in's machine settings (dispatch queue folder, e-mail server, Autodesk Docs options ...)
    /// as the appSettings of the config file next to this assembly ("&lt;assembly&gt;.dll.config"), the
    /// file APSSettings reads too. Saving creates the file when it is missing.
    /// </summary>
    public class AppSettingDao
    {
        private static Configuration Open()
        {
            var map = new ExeConfigurationFileMap { ExeConfigFilename = Assembly.GetExecutingAssembly().Location + ".config" };
            return ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None);
        }

        /// <summary>Null when the setting was never saved.</summary>
        public string GetAppSetting(string name)
        {
            return Open().AppSettings.Settings[name]?.Value;
        }

        public void SaveAppSetting(string name, string value)
        {
            Configuration configuration = Open();
            KeyValueConfigurationCollection settings = configuration.AppSettings.Settings;
            if (settings[name] == null) settings.Add(name, value);
            else settings[name].Value = value;
            configuration.Save(ConfigurationSaveMode.Modified);
        }
    }
}
