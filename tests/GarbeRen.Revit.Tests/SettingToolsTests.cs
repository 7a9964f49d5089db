/*
 * Checks that settings saved through SettingTools read back as written. It covers lot job sheet
 * sets and typed project settings stored on a Revit document, machine-level settings in the
 * add-in's config, and the auto sign-in choice that panel registration acts on. Project settings
 * are addressed by schemas from SchemaProvider. Each getter reports an unsaved value in its own
 * way: null, -1, an empty string or false. The sign-in test uses a shell script that records its
 * first argument, which shows whether the helper ran and with what argument.
 */
using System;
using System.Diagnostics;
using System.IO;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using Xunit;

/// <summary>
/// The add-in's settings through SettingTools: project settings kept on the project information
/// of a document of the Revit stand-in, and machine settings in the add-in's config file.
/// </summary>
public class SettingToolsTests
{
    [Fact]
    public void ALotJobSheetSetSavedWithoutPdfSettingsIsReadBack()
    {
        var doc = new Document();
        // Only Permit is saved as a lot job sheet set; Other exists so the filtered read has a
        // sheet set to leave out.
        var permit = doc.AddElement(new ViewSheetSet { Name = "Permit" });
        doc.AddElement(new ViewSheetSet { Name = "Other" });

        SettingTools.SaveLotJobSheetSets(doc, new System.Collections.Generic.List<GarbeRen.Revit.Models.LotJobSheetSet> { new GarbeRen.Revit.Models.LotJobSheetSet(permit) { Rule = "A" } });

        var read = Assert.Single(SettingTools.GetLotJobSheetSets(doc));
        // A set saved without PDF export settings reads back with a placeholder PDF model rather
        // than a null one.
        Assert.Equal(("Permit", "A", "(Choose a PDF Export)"), (read.ViewSheetSet.Name, read.Rule, read.ExportPDFSettingsModel.Name));
        Assert.Equal("Permit", Assert.Single(SettingTools.GetFilteredLotJobSheetSets(doc)).ViewSheetSet.Name);
    }

    [Fact]
    public void ProjectSettingsAreReadBackAfterASave()
    {
        var doc = new Document();
        var primaryView = SchemaProvider.PrimarySolveViewSchema();
        var wallMode = SchemaProvider.IntAutoDimWallModeSchema();
        var relocate = SchemaProvider.IntAutoDimRelocateDimensionsSchema();
        var flattened = SchemaProvider.FlattenedSheetSchema();

        // Unsaved settings read as "not set", each in the form its callers test for.
        Assert.Null(SettingTools.GetElemIdProjectSetting(doc, primaryView));
        Assert.Equal(-1, SettingTools.GetIntegerProjectSetting(doc, wallMode));
        // The flag picks the not-set result of the general getter: null when true, an empty string
        // when false.
        Assert.Null(SettingTools.GetGeneralProjectSetting(doc, relocate, true));
        Assert.Equal("", SettingTools.GetGeneralProjectSetting(doc, relocate, false));
        Assert.False(SettingTools.GetBoolProjectSetting(doc, flattened));

        // No transaction is open here, so each save opens its own.
        SettingTools.SaveElemIdProjectSetting(doc, primaryView, new ElementId(42L));
        SettingTools.SaveIntegerProjectSetting(doc, wallMode, 3);
        SettingTools.SaveGeneralProjectSetting(doc, relocate, "1.5");
        SettingTools.SaveBoolProjectSetting(doc, flattened, true);
        // No transaction is left open after the four saves, so each one committed what it opened.
        Assert.False(doc.IsModifiable);

        Assert.Equal(42L, SettingTools.GetElemIdProjectSetting(doc, primaryView).Value);
        Assert.Equal(3, SettingTools.GetIntegerProjectSetting(doc, wallMode));
        Assert.Equal("1.5", SettingTools.GetGeneralProjectSetting(doc, relocate, true));
        Assert.True(SettingTools.GetBoolProjectSetting(doc, flattened));

        // Inside the caller's transaction, a save joins it; an empty text or a null id removes
        // the setting, so relocation reads as off again.
        using (var t = new Transaction(doc, "Edit settings"))
        {
            t.Start();
            SettingTools.SaveGeneralProjectSetting(doc, relocate, "");
            SettingTools.SaveElemIdProjectSetting(doc, primaryView, null);
            t.Commit();
        }
        Assert.Null(SettingTools.GetGeneralProjectSetting(doc, relocate, true));
        Assert.Null(SettingTools.GetElemIdProjectSetting(doc, primaryView));
        // The integer setting was not touched inside the transaction, so it still reads 3.
        Assert.Equal(3, SettingTools.GetIntegerProjectSetting(doc, wallMode));
    }

    [Fact]
    public void MachineSettingsAreReadBackAfterASave()
    {
        // A random name keeps this test from reading a value left by another run.
        string name = "TestSetting" + Guid.NewGuid().ToString("N");
        Assert.Null(SettingTools.GetAppSetting(name));

        SettingTools.SaveAppSetting(name, @"\\server\dispatch");
        // The second save overwrites the first value under the same name.
        SettingTools.SaveAppSetting(name, @"\\server\queue");

        // Reading through AppSettingDao directly shows that SaveAppSetting wrote to the store the
        // DAO reads.
        Assert.Equal(@"\\server\queue", new AppSettingDao().GetAppSetting(name));
    }

    [Fact]
    public void AutoSignInTickedInTheSettingsWindowRunsTheSignInHelperAtStartUp()
    {
        var (doc, _) = RevitSession.Open();
        string marker = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
        // The script writes its first argument into the marker file, which the final assert reads
        // back.
        File.WriteAllText(marker + ".sh", "#!/bin/sh\necho $1 > " + marker + "\n");
        // The script has to be executable to be launched as the sign-in helper.
        Process.Start("chmod", "+x " + marker + ".sh").WaitForExit();
        SettingTools.SaveAppSetting("ACCAutoLoginExecutableLocation", marker + ".sh");
        // Signed in already, so the start reads no profile from the cloud.
        OAuthHandler.User = new UserProfileModel();
        var window = new GarbeRen.Revit.Views.Settings(doc) { AutoLogin = true };
        try
        {
            // Running the command stores the ticked choice, so the panel registration that follows
            // sees auto sign-in switched on.
            window.OnAutoLoginSelectionChangedCommand.Execute(null);
            // Registering the panels at start-up is the step that launches the helper.
            new ExtApp().RegisterGarbeRenPanels(new UIControlledApplication(new ControlledApplication(new Application())));
        }
        finally
        {
            // The choice is switched back off in finally, so later tests start without auto
            // sign-in whether or not the assert passes.
            window.AutoLogin = false;
            window.OnAutoLoginSelectionChangedCommand.Execute(null);
            OAuthHandler.User = null;
        }
        // The helper was started with AutoLoginFromRevit as its first argument.
        Assert.Equal("AutoLoginFromRevit", File.ReadAllText(marker).Trim());
    }
}
