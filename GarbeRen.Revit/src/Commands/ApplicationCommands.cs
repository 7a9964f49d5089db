using System;
using System.Windows.Interop;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using System.Windows;

namespace GarbeRen.Revit.Commands;

// The cloud model settings, the GarbeRen Remote palette, and the Beta and New Version buttons.

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class EditCloudModelSettings : IExternalCommand
{
    /// <summary>
    /// Where a cloud model's garberen.xml lives (the workspace folder of this machine and the
    /// project's folder under it) and how its files are handled; saved on OK.
    /// </summary>
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("GarbeRen - Cloud Model Settings");
            var uiapp = commandData.Application;
            var doc = uiapp.ActiveUIDocument.Document;

            var v = new Views.CloudModelSettings();
            v.WorkspaceLocation = SettingTools.GetAppSetting(GarbeRenDefaults.workspaceField);
            v.ProjectFolder = SettingTools.GetGeneralProjectSetting(doc, SchemaProvider.GarbeRenProjectFolderSchema(), false);
            v.IsKeepInTempFolder = bool.TryParse(SettingTools.GetAppSetting(GarbeRenDefaults.keepTempField), out bool keep) && keep;
            v.DisableBackupGarberenXML = bool.TryParse(SettingTools.GetAppSetting(GarbeRenDefaults.disableBackupLspecField), out bool disable) && disable;
            new WindowInteropHelper(v) { Owner = uiapp.MainWindowHandle };
            if (v.ShowDialog() == true)
            {
                SettingTools.SaveAppSetting(GarbeRenDefaults.workspaceField, v.WorkspaceLocation);
                SettingTools.SaveAppSetting(GarbeRenDefaults.keepTempField, v.IsKeepInTempFolder.ToString());
                SettingTools.SaveAppSetting(GarbeRenDefaults.disableBackupLspecField, v.DisableBackupGarberenXML.ToString());
                SettingTools.SaveGeneralProjectSetting(doc, SchemaProvider.GarbeRenProjectFolderSchema(), v.ProjectFolder);
                // The project's garberen.xml is found from the settings just saved.
                string garbeRenFile = GarbeRenDefaults.GetGarbeRenXML(doc);
                if (!string.IsNullOrEmpty(garbeRenFile) && System.IO.File.Exists(garbeRenFile))
                    GarbeRen.Common.GarbeRenXml.SaveAutodeskDocsDisableBackupGarberenXMLSettings(garbeRenFile, v.DisableBackupGarberenXML);
            }
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(EditCloudModelSettings)}", ex);
            return Result.Cancelled;
        }
        return Result.Succeeded;
    }
}

[Transaction(TransactionMode.ReadOnly)]
public class Server : IExternalCommand
{
    /// <summary>Shows the GarbeRen Remote palette (registered only with a server licence).</summary>
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("GarbeRen Remote - Remote");
            commandData.Application.GetDockablePane(new DockablePaneId(new Guid(GarbeRenDefaults.ServerPaletteId))).Show();
        }
        catch (Exception ex)
        {
            MessageBox.Show("The GarbeRen Remote Palette has not been registered. Please close all open projects or restart Revit.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Error);
            Logger.LogError("Execute", ex);
        }
        return Result.Succeeded;
    }
}

[Transaction(TransactionMode.Manual)]
public class Beta : IExternalCommand
{
    /// <summary>The Beta button (labelled with the beta build's version) opens the release notes.</summary>
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements) =>
        new ReleaseNotesGarbeRen().Execute(commandData, ref message, elements);
}

[Transaction(TransactionMode.Manual)]
public class GetLatestVersion : IExternalCommand
{
    /// <summary>The New Version button opens the downloads page.</summary>
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements) =>
        new DownloadsGarbeRen().Execute(commandData, ref message, elements);
}
