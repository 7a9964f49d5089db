using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Commands;

/// <summary>
/// What the option commands of the ribbon share: the elements the option is edited for, and those
/// elements grouped by the option they already carry.
/// </summary>
internal static class OptionCommandTools
{
    /// <summary>
    /// The elements picked (the current selection in the active view starts the pick); null when the
    /// pick is cancelled.
    /// </summary>
    internal static List<Element> SelectElements(UIDocument uidoc, ISelectionFilter filter, string prompt) =>
        UserInput.SelectElems(uidoc, filter, prompt, true);

    /// <summary>
    /// One option per distinct option among the elements (elements carrying matching options share
    /// it, elements without one share a new option), with its elements, largest group first.
    /// </summary>
    internal static List<T> GroupByOption<T>(IEnumerable<Element> elems, Func<Element, T> getOption, Func<T, List<T>, T> findDuplicate) where T : ObjectOptBase
    {
        var groups = new List<T>();
        foreach (var elem in elems)
        {
            var opt = getOption(elem);
            var same = findDuplicate(opt, groups);
            if (same == null)
            {
                opt.Elems.Add(elem);
                groups.Add(opt);
            }
            else same.Elems.Add(elem);
        }
        return groups.OrderByDescending(o => o.Elems.Count).ToList();
    }

    /// <summary>
    /// Opens the editor for a single option, or the chooser when the elements carry several.
    /// </summary>
    internal static void ShowOptions<T>(List<T> opts, int elemCount, Action<T> showEdit, Action<List<T>, int> showSel)
    {
        if (opts.Count == 1) showEdit(opts[0]);
        else showSel(opts, elemCount);
    }
}
