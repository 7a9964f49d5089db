using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using GarbeRen.Common;
using GarbeRen.Revit;
using GarbeRen.Revit.Commands;
using Xunit;

/// <summary>
/// The jobs behind a licence check that the QLM stand-in never passes: upgrading projects,
/// whose command checks the licence before it queues anything, and the RDO converter,
/// whose button needs the licence and its converter feature.
/// </summary>
public class LicensedJobTests
{
    [Fact]
    public void WithoutALicenceUpgradeProjectsQueuesNothingAndTheConverterIsUnavailable()
    {
        var f = new SolveFixture();
        f.UiApp.Activate(f.Doc);

        var shown = ShownMessages.During(() => Assert.Throws<InvalidOperationException>(() => f.UiApp.RunCommand(new UpgradeProjects(), out _)));

        Assert.StartsWith("Your license is not valid", shown[0]);
        Assert.Null(f.App.ProgressDialog);
        Assert.False(new RdoConverterAvailability().IsCommandAvailable(f.UiApp, null));
    }

    [Fact]
    public void TheConvertersNewGarberenXmlHoldsTheLabelDistancesWhereTheyAreRead()
    {
        var doc = new Document();
        var set = doc.AddElement(new Element { Name = "Kitchen" });
        doc.AddElement(new DesignOption { Name = "Island" }).AddParameter("Option Set", StorageType.ElementId, set.Id, BuiltInParameter.OPTION_SET_ID);
        string spec = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "garberen.xml");
        string error = null;

        Assert.True(RdoXmlWriterService.WriteToGarbeRenXml(doc, ref error, spec));

        var ps = GarbeRenXml.GetProjectSettings(spec);
        Assert.Equal(20.0, ps.CenterLabelMaxObjectExtents);
        Assert.Equal(10.0, ps.GroupLabelsMaxObjectDistance);
    }

    [Fact]
    public void AnOptionAddedLaterIsWrittenBesideOneWhoseNameItBegins()
    {
        var doc = new Document();
        var set = doc.AddElement(new Element { Name = "Kitchen" });
        doc.AddElement(new DesignOption { Name = "Island_Wide" }).AddParameter("Option Set", StorageType.ElementId, set.Id, BuiltInParameter.OPTION_SET_ID);
        string spec = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "garberen.xml");
        string error = null;
        Assert.True(RdoXmlWriterService.WriteToGarbeRenXml(doc, ref error, spec));

        doc.AddElement(new DesignOption { Name = "Island" }).AddParameter("Option Set", StorageType.ElementId, set.Id, BuiltInParameter.OPTION_SET_ID);
        Assert.True(RdoXmlWriterService.WriteToGarbeRenXml(doc, ref error, spec));

        Assert.Equal(new[] { "ISLAND", "ISLAND_WIDE" }, GarbeRenXml.GetOptSels(spec, true).Select(o => o.Name).OrderBy(n => n));
    }
}

/// <summary>
/// The texts of the WPF message boxes shown while an action runs: the WPF stand-in traces each one
/// (category "WPF message box") before it refuses to show it.
/// </summary>
internal sealed class ShownMessages : TraceListener
{
    private readonly List<string> texts = new List<string>();

    public static List<string> During(Action action)
    {
        var listener = new ShownMessages();
        Trace.Listeners.Add(listener);
        try { action(); }
        finally { Trace.Listeners.Remove(listener); }
        return listener.texts;
    }

    public override void WriteLine(string message, string category) { if (category == "WPF message box") texts.Add(message); }
    public override void Write(string message) { }
    public override void WriteLine(string message) { }
}
