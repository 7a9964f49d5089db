using System;
using System.IO;
using System.Reflection;
using Autodesk.Revit.UI;
using GarbeRen.Common.QLM;
using GarbeRen.Revit;
using GarbeRen.Revit.Commands;
using Xunit;

/// <summary>
/// The licence gate of the ribbon's availability classes, over the QLM stand-in that never finds a
/// licence.
/// </summary>
public class AvailabilityTests
{
    [Fact]
    public void CommandsAreRefusedWithoutAValidLicence()
    {
        var ui = new UIApplication(new Autodesk.Revit.ApplicationServices.Application());
        FieldInfo thisApp = typeof(ExtApp).GetField("thisApp", BindingFlags.Static | BindingFlags.NonPublic);

        // Before the add-in has started, no licence has been checked.
        thisApp.SetValue(null, null);
        Assert.False(new GarbeRenAvailability().IsCommandAvailable(ui, null));

        // The start-up check as ExtApp makes it; the stand-in refuses.
        string dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName;
        string settings = Path.Combine(dir, "GarbeRen for Revit 1.0.lw.xml");
        var app = new ExtApp { lv = new LicenseValidator(settings) };
        app.QlmValid = LicenseTools.IsValid(app.lv, settings, IntPtr.Zero, false);
        thisApp.SetValue(null, app);
        try
        {
            Assert.False(app.QlmValid);
            Assert.False(new GarbeRenAvailability().IsCommandAvailable(ui, null));
            Assert.False(new SolveLotAvailability().IsCommandAvailable(ui, null));
        }
        finally
        {
            thisApp.SetValue(null, null);
        }
    }
}
