/*
 * Holds a Revit link type together with its name and in-session file path as bindable dependency
 * properties.
 */
using System.Windows;
using Autodesk.Revit.DB;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Models;

public class RevitLinkTypeModel : DependencyObject
{
    public static DependencyProperty RevitLinkTypeProperty =
        DependencyProperty.Register("RevitLinkType", typeof(RevitLinkType), typeof(RevitLinkTypeModel));

    public static DependencyProperty NameProperty =
        DependencyProperty.Register("Name", typeof(string), typeof(RevitLinkTypeModel));

    public static DependencyProperty FilePathProperty =
        DependencyProperty.Register("FilePath", typeof(string), typeof(RevitLinkTypeModel));


    public RevitLinkType RevitLinkType
    {
        get { return (RevitLinkType)GetValue(RevitLinkTypeProperty); }
        set { SetValue(RevitLinkTypeProperty, value); }
    }

    public string Name
    {
        get { return Conversions.ToString(GetValue(NameProperty)); }
        set { SetValue(NameProperty, value); }
    }

    public string FilePath
    {
        get { return Conversions.ToString(GetValue(FilePathProperty)); }
        set { SetValue(FilePathProperty, value); }
    }

    /// <summary>
    /// The parameterless form leaves the link type null and both strings empty, giving a
    /// placeholder entry with no Revit element behind it.
    /// </summary>
    public RevitLinkTypeModel()
    {
        RevitLinkType = null;
        Name = "";
        FilePath = "";
    }

    /// <summary>
    /// Name and path are read once here and not refreshed later; the path is the in-session path of
    /// the link's external resource reference, and vss must not be null.
    /// </summary>
    public RevitLinkTypeModel(RevitLinkType vss)
    {
        RevitLinkType = vss;
        Name = vss.Name;
        var filepath = vss.GetExternalResourceReference(ExternalResourceTypes.BuiltInExternalResourceTypes.RevitLink);
        FilePath = filepath.InSessionPath;
    }
}
