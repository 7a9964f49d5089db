/*
 * Represents a solved Revit model held in the cloud, keeping its display name, a short form of
 * that name and its model and project GUIDs as bindable properties. A file is built either from an
 * APSRevitCloudModel, whose setter copies the name and both GUIDs out of that object, or from a
 * project id, model id and name given as strings. Name overrides the base property with storage
 * registered on this type, and its setter also derives NameOnly.
 */
using System.Windows;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using Log = GarbeRen.Logging.Logger;

namespace GarbeRen.Revit.Models;

public class SolvedRevitCloudFile : SolvedRevitFile
{
    public static DependencyProperty APSRevitCloudModelProperty = DependencyProperty.Register("APSRevitCloudModel", typeof(APSRevitCloudModel), typeof(SolvedRevitCloudFile));
    public static DependencyProperty NameOnlyProperty = DependencyProperty.Register("NameOnly", typeof(string), typeof(SolvedRevitCloudFile));
    public static DependencyProperty NameProperty = DependencyProperty.Register("Name", typeof(string), typeof(SolvedRevitCloudFile));
    public static DependencyProperty ModelGuidProperty = DependencyProperty.Register("ModelGuid", typeof(string), typeof(SolvedRevitCloudFile));
    public static DependencyProperty ProjectGuidProperty = DependencyProperty.Register("ProjectGuid", typeof(string), typeof(SolvedRevitCloudFile));
    /// <summary>
    /// The setter writes the name and both GUIDs into their own properties straight after storing
    /// the model; a null model throws when its Name is read.
    /// </summary>
    public APSRevitCloudModel APSRevitCloudModel
    {
        get { return (APSRevitCloudModel)GetValue(APSRevitCloudModelProperty); }
        set
        {
            SetValue(APSRevitCloudModelProperty, value);
            SetValue(NameProperty, value.Name);
            SetValue(ModelGuidProperty, value.ModelGuid);
            SetValue(ProjectGuidProperty, value.ProjectGuid);
        }
    }
    public string NameOnly
    {
        get => (string)GetValue(NameOnlyProperty);
        set { SetValue(NameOnlyProperty, value); }
    }
    /// <summary>
    /// Reads and writes the NameProperty registered on this type, not the base's; base code calling
    /// Name still reaches this override because Name is virtual.
    /// </summary>
    public override string Name
    {
        get { return (string)GetValue(NameProperty); }
        set
        {
            SetValue(NameProperty, value);
            // Keeps the text after the last slash: "Projects/Site/Tower.rvt" gives "Tower.rvt",
            // and a name with no slash is kept whole. Split always returns at least one piece, so
            // ^1 is valid; a null name throws here.
            var pcs = value.Split("/");
            NameOnly = pcs[^1];
        }
    }
    public string ModelGuid
    {
        get { return (string)GetValue(ModelGuidProperty); }
        set { SetValue(ModelGuidProperty, value); }
    }
    public string ProjectGuid
    {
        get { return (string)GetValue(ProjectGuidProperty); }
        set { SetValue(ProjectGuidProperty, value); }
    }
    public SolvedRevitCloudFile(APSRevitCloudModel _fi)
    {
        IsExpanded = true;
        IsEnabled = true;
        APSRevitCloudModel = _fi;
        ViewGroups = [];
    }
    /// <summary>
    /// Used when only the ids and name are known; APSRevitCloudModel stays null, and setting Name
    /// through its property also fills NameOnly.
    /// </summary>
    public SolvedRevitCloudFile(string _projectId, string _modelId, string _name)
    {
        IsExpanded = true;
        IsEnabled = true;
        ProjectGuid = _projectId;
        ModelGuid = _modelId;
        Name = _name;
        ViewGroups = [];
    }
}
