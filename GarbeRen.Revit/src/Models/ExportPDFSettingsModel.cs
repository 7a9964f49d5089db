/*
 * Wraps a Revit PDF export settings element together with its display name, both as bindable WPF
 * dependency properties.
 */
using Autodesk.Revit.DB;
using System.Windows;

namespace GarbeRen.Revit.Models;

public class ExportPDFSettingsModel : DependencyObject
{
    public static DependencyProperty ExportPDFSettingsProperty = DependencyProperty.Register(nameof(ExportPDFSettings), typeof(ExportPDFSettings), typeof(ExportPDFSettingsModel));
    public ExportPDFSettings ExportPDFSettings
    {
        get { return (ExportPDFSettings)GetValue(ExportPDFSettingsProperty); }
        set { SetValue(ExportPDFSettingsProperty, value); }
    }
    public static DependencyProperty NameProperty = DependencyProperty.Register(nameof(Name), typeof(string), typeof(ExportPDFSettingsModel));
    public string Name
    {
        get { return (string)GetValue(NameProperty); }
        set { SetValue(NameProperty, value); }
    }
    /// <summary>
    /// Gives an empty entry with null settings and an empty name, usable as a blank choice.
    /// </summary>
    public ExportPDFSettingsModel()
    {
        this.ExportPDFSettings = null;
        this.Name = "";
    }
    /// <summary>
    /// Unlike the DWG model, no null check is made here, so eps must not be null when its element
    /// name is read.
    /// </summary>
    public ExportPDFSettingsModel(ExportPDFSettings eps)
    {
        this.ExportPDFSettings = eps;
        this.Name = ((Element)eps).Name;
    }
}
