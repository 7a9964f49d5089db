/*
 * Exposes a Revit element, its numeric id and its name as WPF dependency properties so they can be
 * bound in a view. The element constructor copies the id and name once, so a later rename of the
 * element does not show here. The parameterless constructor leaves all three at their defaults.
 */
using Autodesk.Revit.DB;
using System.Windows;

namespace GarbeRen.Revit.Models;

public class ElementModel : DependencyObject
{
    public static DependencyProperty ElementProperty = DependencyProperty.Register(nameof(Element), typeof(Element), typeof(ElementModel));
    public Element Element
    {
        get { return (Element)GetValue(ElementProperty); }
        set { SetValue(ElementProperty, value);}
    }
    public static DependencyProperty ElementIdProperty = DependencyProperty.Register(nameof(ElementId), typeof(long), typeof(ElementModel));
    public long ElementId
    {
        get { return (long)GetValue(ElementIdProperty); }
        set { SetValue(ElementIdProperty, value);}
    }
    public static DependencyProperty ElementNameProperty = DependencyProperty.Register("Name", typeof(string), typeof(ElementModel));
    public string ElementName
    {
        get { return (string)GetValue(ElementNameProperty); }
        set { SetValue(ElementNameProperty, value); }
    }
    /// <summary>
    /// e must not be null, since its Id and Name are read straight away.
    /// </summary>
    public ElementModel(Element e)
    {
        this.Element = e;
        this.ElementId = e.Id.Value;
        this.ElementName = e.Name;
    }
    public ElementModel()
    {
    }
}
