using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.UI;
using GarbeRen.Revit;
using Xunit;

/// <summary>
/// The add-in started as Revit starts it, through ExtApp.OnStartup on the stand-ins, with the
/// runtime files it ships. The licence stand-in refuses, so the start shows the licence wizard (a
/// Windows Forms window: it needs a display, so an Xvfb server of this machine is started when
/// there is none); the test closes it without a key, as a user who has none would.
/// </summary>
public class StartTests
{
    [Fact]
    public void WithoutALicenceTheStartBuildsTheRibbonWhoseButtonsNameTheAddInsClassesAndTheShutdownDeletesJobFolders()
    {
        Process xvfb = StartDisplayIfNone();
        EventHandler closeWizard = (s, e) =>
        {
            foreach (var form in System.Windows.Forms.Application.OpenForms.Cast<System.Windows.Forms.Form>().ToList()) form.Close();
        };
        System.Windows.Forms.Application.Idle += closeWizard;
        var app = new ExtApp();
        var revit = new Application();
        var uiApp = new UIControlledApplication(new ControlledApplication(revit));
        try
        {
            Assert.Equal(Result.Succeeded, app.OnStartup(uiApp));
        }
        finally
        {
            System.Windows.Forms.Application.Idle -= closeWizard;
            if (xvfb != null) { xvfb.Kill(); xvfb.Dispose(); Environment.SetEnvironmentVariable("DISPLAY", null); }
        }

        Assert.False(app.QlmValid);
        Assert.False(app.RdoConverterLicensed);
        // The ribbon is built without a licence (its availability classes keep the commands
        // unavailable); no Remote panel (not a server licence), no Beta panel (IsBeta false in
        // the config file) and no New Version panel (no licence server answers).
        var panels = uiApp.GetRibbonPanels("GarbeRen");
        Assert.Equal(new[] { "GarbeRen", "Utilities", "Auto Dimension", "Option", "Label", "Solve", "Master Set Tools", " Detail Management " },
                     panels.Select(p => p.Name));
        // Without the RDO converter, Find & Replace stands alone.
        Assert.Equal("Find and Replace Option Rule", panels[1].GetItems().Last().Name);

        // Revit loads each button's command and availability classes by name from the button's
        // assembly only when the button is used: each must be there, of the right kind.
        var buttons = panels.SelectMany(p => p.GetItems())
                            .SelectMany(i => i is PulldownButton pd ? pd.GetItems().Cast<RibbonItem>() : new[] { i })
                            .Cast<PushButton>().ToList();
        Assert.Equal(96, buttons.Count);
        Assembly addIn = typeof(ExtApp).Assembly;
        foreach (PushButton b in buttons)
        {
            Assert.Equal(addIn.Location, b.CommandAssemblyName);
            Assert.True(typeof(IExternalCommand).IsAssignableFrom(addIn.GetType(b.CommandClassName)), b.CommandClassName);
            Assert.True(typeof(IExternalCommandAvailability).IsAssignableFrom(addIn.GetType(b.CommandAvailabilityClassName)), b.CommandAvailabilityClassName);
        }
        // Once Revit is up, AppInit starts logging with the (empty) info of the refused licence.
        Assert.Empty(ShownMessages.During(revit.RaiseApplicationInitialized));

        // Revit's shutdown (in this test, as the host's panes are registered once per process)
        // deletes the session's job folders.
        string jobFolder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "job")).FullName;
        app.TempJobFolders.Add(jobFolder);
        Assert.Equal(Result.Succeeded, app.OnShutdown(uiApp));
        Assert.False(Directory.Exists(jobFolder));
    }

    /// <summary>An Xvfb server on a free display, made this process's display; null when there is one.</summary>
    private static Process StartDisplayIfNone()
    {
        if (!string.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY"))) return null;
        var xvfb = Process.Start(new ProcessStartInfo("Xvfb", "-displayfd 1 -nolisten tcp") { UseShellExecute = false, RedirectStandardOutput = true });
        Environment.SetEnvironmentVariable("DISPLAY", ":" + xvfb.StandardOutput.ReadLine());
        return xvfb;
    }
}
