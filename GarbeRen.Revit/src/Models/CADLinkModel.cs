using System.Windows;
using Autodesk.Revit.DB;
using GarbeRen.Common.Models;

namespace GarbeRen.Revit.Models;

/// <summary>
/// One CAD link placed in a master-set view: its link type, the option set and source view name
/// read from the instance's master-set data, and the path the link points at.
/// </summary>
public class CADLinkModel : DependencyObject
{
    public static DependencyProperty CADLinkTypeProperty =
        DependencyProperty.Register("CADLinkType", typeof(CADLinkType), typeof(CADLinkModel));

    public static DependencyProperty OptionSetProperty =
        DependencyProperty.Register("OptionSet", typeof(OptSet), typeof(CADLinkModel));

    public static DependencyProperty ViewNameProperty =
        DependencyProperty.Register("ViewName", typeof(string), typeof(CADLinkModel));

    public static DependencyProperty FilePathProperty =
        DependencyProperty.Register("FilePath", typeof(string), typeof(CADLinkModel));

    public CADLinkType CADLinkType
    {
        get { return (CADLinkType)GetValue(CADLinkTypeProperty); }
        set { SetValue(CADLinkTypeProperty, value); }
    }

    public OptSet OptionSet
    {
        get { return (OptSet)GetValue(OptionSetProperty); }
        set { SetValue(OptionSetProperty, value); }
    }

    public string ViewName
    {
        get { return (string)GetValue(ViewNameProperty); }
        set { SetValue(ViewNameProperty, value); }
    }

    public string FilePath
    {
        get { return (string)GetValue(FilePathProperty); }
        set { SetValue(FilePathProperty, value); }
    }

    /// <summary>
    /// A link to an external file shows the path the user sees; a link to an external resource
    /// shows the resource's session path.
    /// </summary>
    public CADLinkModel(CADLinkType clt, OptSet os, string viewName)
    {
        CADLinkType = clt;
        OptionSet = os;
        ViewName = viewName;
        if (clt.IsExternalFileReference())
            FilePath = ModelPathUtils.ConvertModelPathToUserVisiblePath(clt.GetExternalFileReference().GetPath());
        else
            FilePath = clt.GetExternalResourceReference(ExternalResourceTypes.BuiltInExternalResourceTypes.CADLink)?.InSessionPath ?? "";
    }
}
