/*
 * Wraps a Revit DWG export settings element together with a display name, both as bindable WPF
 * dependency properties.
 */
using Autodesk.Revit.DB;
using System.Windows;

namespace GarbeRen.Revit.Models;

public class ExportDwgSetupModel : DependencyObject
{
    public static DependencyProperty ExportDWGSettingsProperty = DependencyProperty.Register(nameof(ExportDWGSettings), typeof(ExportDWGSettings), typeof(ExportDwgSetupModel));
    public ExportDWGSettings ExportDWGSettings
    {
        get { return (ExportDWGSettings)GetValue(ExportDWGSettingsProperty); }
        set { SetValue(ExportDWGSettingsProperty, value); }
    }
    public static DependencyProperty NameProperty = DependencyProperty.Register(nameof(Name), typeof(string), typeof(ExportDwgSetupModel));
    public string Name
    {
        get { return (string)GetValue(NameProperty); }
        set { SetValue(NameProperty, value); }
    }
    public ExportDwgSetupModel(ExportDWGSettings eds)
    {
        this.ExportDWGSettings = eds;
        // A null settings object gets the fixed in-session label as its name, because there is no
        // element to read a name from. Otherwise the name comes from the settings element itself.
        if (this.ExportDWGSettings != null)
            this.Name = ((Element)eds).Name;
        else
            this.Name = "<in-session export setup>";
    }
}
