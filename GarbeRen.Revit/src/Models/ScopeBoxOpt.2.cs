/*
 * Groups scope box option data: the scope box element, an editable list of conditions, the views
 * and elements involved, an area, a bounding box, a parent flag, and an external event with its
 * handler. A static helper decides whether a scope box lies wholly inside another in plan.
 */
using System.Collections.ObjectModel;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace GarbeRen.Revit.Models;

public partial class ScopeBoxOpt : DependencyObject
{
    public EditScopeBoxOptHandler m_Handler;
    public ExternalEvent m_ExEvent;
    public List<View> Views;
    public double Area;
    public List<Element> Elems;
    public BoundingBoxXYZ bb;
    public bool isParent = false;

    public static DependencyProperty ConditionsProperty =
        DependencyProperty.Register("Conditions", typeof(ObservableCollection<ScopeBoxOptCond>),
            typeof(ScopeBoxOpt));

    public static DependencyProperty ScopeBoxProperty =
        DependencyProperty.Register("ScopeBox", typeof(Element), typeof(ScopeBoxOpt));

    public ObservableCollection<ScopeBoxOptCond> Conditions
    {
        get { return (ObservableCollection<ScopeBoxOptCond>)GetValue(ConditionsProperty); }
        set { SetValue(ConditionsProperty, value); }
    }

    public Element ScopeBox
    {
        get { return (Element)GetValue(ScopeBoxProperty); }
        set { SetValue(ScopeBoxProperty, value); }
    }

    /// <summary>
    /// Compares world bounding boxes in X and Y only, and counts a box as a child only if it lies
    /// strictly inside another. A box from (1,1) to (4,4) inside one from (0,0) to (5,5) gives
    /// true, but a shared edge such as Min.X 0 on both gives false. A scope box without a bounding
    /// box is never a child; other boxes without one are skipped, and the box itself is skipped by
    /// id.
    /// </summary>
    public static bool IsChildScopeBox(Element scopeBox, IEnumerable<Element> allScopeBoxes)
    {
        var bbox = scopeBox.get_BoundingBox(null);
        if (bbox == null) return false;

        foreach (var otherScopeBox in allScopeBoxes)
        {
            if (otherScopeBox.Id == scopeBox.Id) continue;

            var otherBbox = otherScopeBox.get_BoundingBox(null);
            if (otherBbox == null) continue;

            if (bbox.Min.X > otherBbox.Min.X &&
                bbox.Min.Y > otherBbox.Min.Y &&
                bbox.Max.X < otherBbox.Max.X &&
                bbox.Max.Y < otherBbox.Max.Y)
            {
                return true;
            }
        }

        return false;
    }

    /// <summary>
    /// Starts with one empty condition that refers back to this option, and with empty lists of
    /// views and elements.
    /// </summary>
    public ScopeBoxOpt()
    {
        Conditions = new ObservableCollection<ScopeBoxOptCond>();
        Conditions.Add(new ScopeBoxOptCond(this));
        Views = new List<View>();
        Elems = new List<Element>();
    }
}
