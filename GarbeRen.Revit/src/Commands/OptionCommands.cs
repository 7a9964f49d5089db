/*
 * Each command logs its event, gets the elements whose option is edited, and opens a dialog
 * through ExtApp.thisApp. Every exception is caught into a critical log entry and
 * Result.Cancelled. Picked elements go through OptionCommandTools. GroupByOption merges the
 * elements whose options FindDuplicate reports as equal and orders the groups largest first.
 * ShowOptions opens the editor when exactly one group remains and the chooser otherwise. The
 * active view and Project Information commands skip picking and grouping and always open the
 * editor for that one element. Object, property and transform picks share SelObjectOptionFilter,
 * and text picks use SelTextOptionFilter.
 */
using System;
using System.Collections.Generic;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Commands;

// The ribbon's Option panel (Object, Property, Text and Transform options): each command picks the
// elements, groups them by the option they carry and opens the option editor (one option) or the
// option chooser (several) through ExtApp.

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class AddEditObjectOption : IExternalCommand
{
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Option - Object");
            var uiapp = commandData.Application;
            var elems = OptionCommandTools.SelectElements(uiapp.ActiveUIDocument, new SelObjectOptionFilter(), "Select Object(s) to assign an Object Option to");
            // A null result (the pick was cancelled) and an empty pick both end here as Cancelled,
            // before any option is read.
            if (elems == null || elems.Count < 1) return Result.Cancelled;

            // For example, five picked elements, three carrying one option and two carrying none,
            // give two groups with the three-element option first. Since there is more than one
            // group, ShowOptions opens the chooser with the list and the count 5.
            var opts = OptionCommandTools.GroupByOption(elems, OptionTools.GetObjectOption, (o, g) => o.FindDuplicate(g));
            OptionCommandTools.ShowOptions(opts, elems.Count, o => ExtApp.thisApp.ShowEditObjectOptDialog(uiapp, o), (l, n) => ExtApp.thisApp.ShowSelObjectOptDialog(uiapp, l, n));
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(AddEditObjectOption)}", ex);
            return Result.Cancelled;
        }
        return Result.Succeeded;
    }
}

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class AddEditActiveViewObjectOption : IExternalCommand
{
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Option - Active View Object");
            var uiapp = commandData.Application;
            View view = uiapp.ActiveUIDocument.Document.ActiveView;
            // The active view is not picked or grouped. Its option gets the view as its only
            // element, and the editor opens, never the chooser.
            var opt = OptionTools.GetObjectOption(view);
            opt.Elems.Add(view);
            ExtApp.thisApp.ShowEditObjectOptDialog(uiapp, opt);
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(AddEditActiveViewObjectOption)}", ex);
            return Result.Cancelled;
        }
        return Result.Succeeded;
    }
}

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class AddEditPropertyOption : IExternalCommand
{
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Option - Property");
            var uiapp = commandData.Application;
            var doc = uiapp.ActiveUIDocument.Document;
            var elems = OptionCommandTools.SelectElements(uiapp.ActiveUIDocument, new SelObjectOptionFilter(), "Select Object(s) to assign a Property Option to");
            if (elems == null || elems.Count < 1) return Result.Cancelled;

            // Unlike GetObjectOption, the property, text and transform readers also take the
            // document, so a lambda captures doc. GroupByOption then merges and orders as for
            // objects.
            var opts = OptionCommandTools.GroupByOption(elems, e => OptionTools.GetPropertyOption(doc, e, false), (o, g) => o.FindDuplicate(g));
            OptionCommandTools.ShowOptions(opts, elems.Count, o => ExtApp.thisApp.ShowEditPropertyOptDialog(uiapp, o), (l, n) => ExtApp.thisApp.ShowSelPropertyOptDialog(uiapp, l, n));
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(AddEditPropertyOption)}", ex);
            return Result.Cancelled;
        }
        return Result.Succeeded;
    }
}

/// <summary>
/// Property options of one element that is not picked: the active view, or Project Information.
/// </summary>
internal static class SingleElementPropertyOption
{
    /// <summary>
    /// Shared by the active view and Project Information commands. isActiveView is set on the open
    /// editor afterwards, because ShowEditPropertyOptDialog takes no such flag.
    /// </summary>
    internal static void Show(UIApplication uiapp, Element elem, bool isActiveView)
    {
        var doc = uiapp.ActiveUIDocument.Document;
        var opt = OptionTools.GetPropertyOption(doc, elem, false);
        // The element is added by hand, as GroupByOption does for each picked element, so the
        // editor has something to apply the option to.
        opt.Elems.Add(elem);
        ExtApp.thisApp.ShowEditPropertyOptDialog(uiapp, opt);
        // The editor was opened for this option (it is not when the element has no properties).
        if (ExtApp.thisApp.EditPropertyOpt?.EditOpt == opt)
            ExtApp.thisApp.EditPropertyOpt.IsActiveViewPropertyOpt = isActiveView;
    }
}

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class AddEditActiveViewPropertyOption : IExternalCommand
{
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Option - Active View Property");
            var uiapp = commandData.Application;
            // Passes true so the editor is marked as editing the active view's property option.
            // The Project Information command passes false.
            SingleElementPropertyOption.Show(uiapp, uiapp.ActiveUIDocument.Document.ActiveView, true);
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(AddEditActiveViewPropertyOption)}", ex);
            return Result.Cancelled;
        }
        return Result.Succeeded;
    }
}

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class AddEditProjectInfoPropertyOption : IExternalCommand
{
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Option - Project Information Property");
            var uiapp = commandData.Application;
            // ProjectInformation is the document's single project information element, so there is
            // nothing to pick.
            SingleElementPropertyOption.Show(uiapp, uiapp.ActiveUIDocument.Document.ProjectInformation, false);
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(AddEditProjectInfoPropertyOption)}", ex);
            return Result.Cancelled;
        }
        return Result.Succeeded;
    }
}

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class AddEditTextOption : IExternalCommand
{
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Option - Text");
            var uiapp = commandData.Application;
            var doc = uiapp.ActiveUIDocument.Document;
            // The prompt asks for text notes, but what can actually be picked is decided by
            // SelTextOptionFilter.
            var elems = OptionCommandTools.SelectElements(uiapp.ActiveUIDocument, new SelTextOptionFilter(), "Select Text Note(s) to assign a Text Option to");
            if (elems == null || elems.Count < 1) return Result.Cancelled;

            var opts = OptionCommandTools.GroupByOption(elems, e => OptionTools.GetTextOption(doc, e), (o, g) => o.FindDuplicate(g));
            OptionCommandTools.ShowOptions(opts, elems.Count, o => ExtApp.thisApp.ShowEditTextOptDialog(uiapp, o), (l, n) => ExtApp.thisApp.ShowSelTextOptDialog(uiapp, l, n));
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(AddEditTextOption)}", ex);
            return Result.Cancelled;
        }
        return Result.Succeeded;
    }
}

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class AddEditTransformOption : IExternalCommand
{
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Option - Transform");
            var uiapp = commandData.Application;
            var doc = uiapp.ActiveUIDocument.Document;
            // Transform options use the object filter, so they can be assigned to the same
            // elements as object and property options.
            var elems = OptionCommandTools.SelectElements(uiapp.ActiveUIDocument, new SelObjectOptionFilter(), "Select Object(s) to assign a Transform Option to");
            if (elems == null || elems.Count < 1) return Result.Cancelled;

            var opts = OptionCommandTools.GroupByOption(elems, e => OptionTools.GetTransformOption(doc, e), (o, g) => o.FindDuplicate(g));
            // elems.Count goes to the chooser along with the groups. With a single group, the
            // transform editor opens directly.
            OptionCommandTools.ShowOptions(opts, elems.Count, o => ExtApp.thisApp.ShowEditTransOptDialog(uiapp, o), (l, n) => ExtApp.thisApp.ShowSelTransOptDialog(uiapp, l, n));
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(AddEditTransformOption)}", ex);
            return Result.Cancelled;
        }
        return Result.Succeeded;
    }
}
