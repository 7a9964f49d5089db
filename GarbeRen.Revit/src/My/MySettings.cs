using System.Configuration;

namespace GarbeRen.Revit.My
{
    /// <summary>
    /// The add-in's My.Settings: user settings kept by ApplicationSettingsBase. The views only save
    /// it once a dialog is accepted; no setting is declared because none is read or written here.
    /// </summary>
    internal sealed class MySettings : ApplicationSettingsBase
    {
        public static MySettings Default { get; } = (MySettings)Synchronized(new MySettings());
    }

    /// <summary>The My.Settings entry point the views use.</summary>
    internal static class MySettingsProperty
    {
        internal static MySettings Settings => MySettings.Default;
    }
}
