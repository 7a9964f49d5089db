/*
 * Holds a CAD link type, a display name and a file path as registered WPF dependency properties,
 * so bound controls see each change. Each plain property reads and writes through GetValue and
 * SetValue on its matching static field.
 */
using System.Windows;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit.Models;

/// <summary>
/// Light bindable wrapper around a CAD link type for pickers: the CAD twin of RevitLinkTypeModel.
/// </summary>
public class CADLinkTypeModel : DependencyObject
{
    public static DependencyProperty CADLinkTypeProperty =
        DependencyProperty.Register("CADLinkType", typeof(CADLinkType), typeof(CADLinkTypeModel));

    public static DependencyProperty NameProperty =
        DependencyProperty.Register("Name", typeof(string), typeof(CADLinkTypeModel));

    public static DependencyProperty FilePathProperty =
        DependencyProperty.Register("FilePath", typeof(string), typeof(CADLinkTypeModel));

    public CADLinkType CADLinkType
    {
        get { return (CADLinkType)GetValue(CADLinkTypeProperty); }
        set { SetValue(CADLinkTypeProperty, value); }
    }

    public string Name
    {
        get { return (string)GetValue(NameProperty); }
        set { SetValue(NameProperty, value); }
    }

    public string FilePath
    {
        get { return (string)GetValue(FilePathProperty); }
        set { SetValue(FilePathProperty, value); }
    }

    /// <summary>
    /// Name and FilePath start as empty strings rather than null, so a fresh entry shows blank
    /// text; nothing here derives them from CADLinkType.
    /// </summary>
    public CADLinkTypeModel()
    {
        CADLinkType = null;
        Name = "";
        FilePath = "";
    }
}
