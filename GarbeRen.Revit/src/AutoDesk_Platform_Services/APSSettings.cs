using System.Configuration;
using System.Reflection;

namespace GarbeRen.Revit.AutoDesk_Platform_Services;

/// <summary>
/// Where the cloud client finds the sign-in and data-management service. Each value is read once
/// from the appSettings of the config file next to this assembly ("&lt;assembly&gt;.dll.config"); a
/// key that is missing keeps its default. Runs and tests point APSBaseUrl at the stand-in.
/// </summary>
public static class APSSettings
{
    public static string BaseUrl { get; set; } = Read("APSBaseUrl", "https://developer.api.autodesk.com");

    public static string ClientId { get; set; } = Read("APSClientId", "");

    /// <summary>
    /// The redirect address registered for the app. The sign-in browser watches for it to catch
    /// the authorisation code.
    /// </summary>
    public static string CallbackUrl { get; set; } = Read("APSCallbackUrl", "http://localhost:8080/api/aps/callback/oauth");

    private static string Read(string key, string fallback)
    {
        var map = new ExeConfigurationFileMap { ExeConfigFilename = Assembly.GetExecutingAssembly().Location + ".config" };
        var configuration = ConfigurationManager.OpenMappedExeConfiguration(map, ConfigurationUserLevel.None);
        string value = configuration.AppSettings.Settings[key]?.Value;

        return string.IsNullOrEmpty(value) ? fallback : value;
    }
}
