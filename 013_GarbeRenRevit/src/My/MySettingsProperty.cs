namespace GarbeRen.Revit.My
{
    /// <summary>
    /// VB-style My.Settings access to the add-in's settings (MySettings), as the code-behinds
    /// converted from VB call it.
    /// </summary>
    internal static class MySettingsProperty
    {
        internal static MySettings Settings => MySettings.Default;
    }
}
