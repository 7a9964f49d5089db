using System.Windows;

namespace GarbeRen.Revit.Models;

/// <summary>
/// One unit of a building in the (unfinished) building solve dialog: a tab in its unit list. The
/// dialog only adds and removes units, so the unit carries no values yet.
/// </summary>
public class BuildingUnit : DependencyObject
{
}
