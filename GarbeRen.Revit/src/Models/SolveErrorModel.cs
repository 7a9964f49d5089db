/*
 * Holds one reported error as bindable WPF dependency properties: four text fields for its type,
 * severity, description and resolution, and two lists of integer element ids. The constructor sets
 * every string to empty and every list to a new empty list, so a fresh instance has no null values
 * for bindings or callers to handle.
 */
using System.Collections.Generic;
using System.Windows;

namespace GarbeRen.Revit.Models;

public class SolveErrorModel : DependencyObject
{
    public static DependencyProperty TypeProperty = DependencyProperty.Register("Type", typeof(string), typeof(SolveErrorModel));
    public static DependencyProperty SeverityProperty = DependencyProperty.Register("Severity", typeof(string), typeof(SolveErrorModel));
    public static DependencyProperty DescriptionProperty = DependencyProperty.Register("Description", typeof(string), typeof(SolveErrorModel));
    public static DependencyProperty ResolutionProperty = DependencyProperty.Register("Resolution", typeof(string), typeof(SolveErrorModel));
    /// <summary>
    /// A plain List&lt;int&gt;, so adding or removing ids does not raise any change notification;
    /// only assigning a new list through the property does.
    /// </summary>
    public static DependencyProperty FailingElementIdsProperty = DependencyProperty.Register("FailingElementIds", typeof(List<int>), typeof(SolveErrorModel));
    /// <summary>
    /// Kept apart from FailingElementIds, so code can tell the elements named as failing from the
    /// other elements linked to the same error.
    /// </summary>
    public static DependencyProperty AdditionalElementIdsProperty = DependencyProperty.Register("AdditionalElementIds", typeof(List<int>), typeof(SolveErrorModel));
    public string Type
    {
        get { return (string)GetValue(TypeProperty); }
        set { SetValue(TypeProperty, value); }
    }
    public string Severity
    {
        get { return (string)GetValue(SeverityProperty); }
        set { SetValue(SeverityProperty, value); }
    }
    public string Description
    {
        get { return (string)GetValue(DescriptionProperty); }
        set { SetValue(DescriptionProperty, value); }
    }
    public string Resolution
    {
        get { return (string)GetValue(ResolutionProperty); }
        set { SetValue(ResolutionProperty, value); }
    }
    public List<int> FailingElementIds
    {
        get { return (List<int>)GetValue(FailingElementIdsProperty); }
        set { SetValue(FailingElementIdsProperty, value); }
    }
    public List<int> AdditionalElementIds
    {
        get { return (List<int>)GetValue(AdditionalElementIdsProperty); }
        set { SetValue(AdditionalElementIdsProperty, value); }
    }
    /// <summary>
    /// Each string starts empty and each list starts as its own new empty instance, so two errors
    /// never share a list.
    /// </summary>
    public SolveErrorModel()
    {
        Type = "";
        Severity = "";
        Description = "";
        Resolution = "";
        FailingElementIds = [];
        AdditionalElementIds = [];
    }
}
