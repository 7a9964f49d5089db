/*
 * Runs the utility external commands, most of them thin wrappers that log an event and hand the
 * work to a helper, an orchestrator or an ExtApp window. Any exception becomes a critical log and
 * a Cancelled or Failed result. The selection commands collect elements and replace the current
 * Revit selection with them. MatchRules holds the main logic: in one transaction it copies each
 * listed rule entity from a picked source element to same-category targets, deletes the rules the
 * source lacks, and then removes option labels from the active view.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.Revit.Helpers;

namespace GarbeRen.Revit.Commands;

// The Utilities panel and the Option Assistant: the section/elevation marker window, selections by
// scope box and by unassociated work plane, find and replace in option rules, matching rules
// between elements, the RDO converter and the master project from a base plan.

[Transaction(TransactionMode.ReadOnly), Regeneration(RegenerationOption.Manual)]
public class ElevationAssistant : IExternalCommand
{
    /// <summary>Opens the Section/Elevation View Marker window (one at a time).</summary>
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Utilities - Elevation Assistant");
            // A second click while the window is open does nothing and still returns Succeeded.
            if (ExtApp.thisApp.ViewSectionMarker is null)
                ExtApp.thisApp.ShowViewSectionMarkerDialog(commandData.Application);
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(ElevationAssistant)}", ex);
            // Failed, not Cancelled as in the selection commands, so Revit reports a failure.
            return Result.Failed;
        }
        return Result.Succeeded;
    }
}

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class SelectObjectsByScopeBox : IExternalCommand
{
    /// <summary>Selects the elements of the active view that lie within the picked scope boxes.</summary>
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Utilities - Scope Box Select");
            var uidoc = commandData.Application.ActiveUIDocument;
            var doc = uidoc.Document;
            var scopeBoxes = UserInput.SelectElems(uidoc, new SelScopeBoxFilter(), "Select Scope Box(es)", true);
            // An empty or cancelled pick returns Cancelled and leaves the current selection as it
            // was.
            if (scopeBoxes == null || scopeBoxes.Count < 1) return Result.Cancelled;

            // Each box is collected against the active view and the ids are merged; Distinct drops
            // elements that lie in more than one box, so ids 10, 11 and 11, 12 give 10, 11, 12.
            var ids = scopeBoxes.SelectMany(sb => ScopeBoxElementCollector.GetElementsInsideScopeBox(doc, sb, doc.ActiveView)).Distinct().ToList();
            uidoc.Selection.SetElementIds(ids);
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(SelectObjectsByScopeBox)}", ex);
            return Result.Cancelled;
        }
        return Result.Succeeded;
    }
}

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class SelectNotAssociated : IExternalCommand
{
    /// <summary>
    /// Selects the face-based families and model lines whose work plane reads "&lt;not associated&gt;".
    /// </summary>
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Utilities - Select Not Associated");
            var uidoc = commandData.Application.ActiveUIDocument;
            // Every non-type element is scanned and filtered in memory by type and by the display
            // string of the Work Plane parameter; the null-conditional skips elements that lack
            // that parameter.
            var ids = new FilteredElementCollector(uidoc.Document).WhereElementIsNotElementType()
                .Where(e => (e is FamilyInstance || e is ModelCurve)
                            && string.Equals(e.LookupParameter("Work Plane")?.AsValueString(), "<not associated>", StringComparison.OrdinalIgnoreCase))
                .Select(e => e.Id).ToList();
            // The selection is replaced even when nothing matched, which clears it, and the dialog
            // then reports 0.
            uidoc.Selection.SetElementIds(ids);
            TaskDialog.Show("Select <not associated>", ids.Count + " element(s) with a <not associated> work plane selected.");
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(SelectNotAssociated)}", ex);
            return Result.Cancelled;
        }
        return Result.Succeeded;
    }
}

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class FindAndReplaceOptionRule : IExternalCommand
{
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Utilities - Find & Replace");
            // All work, including any model change and its transaction, is left to
            // FindReplaceOptionRules.
            ProjectTools.FindReplaceOptionRules(commandData.Application);
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(FindAndReplaceOptionRule)}", ex);
            return Result.Cancelled;
        }
        return Result.Succeeded;
    }
}

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class MatchRules : IExternalCommand
{
    /// <summary>
    /// The rules (option and auto dimension data) of one picked element replace those of the other
    /// picked elements of its category; rule kinds the source does not have are removed from them.
    /// </summary>
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Utilities - Match Rules");
            var uidoc = commandData.Application.ActiveUIDocument;
            var doc = uidoc.Document;

            var srcRef = UserInput.SelectElemRef(uidoc, new SelObjectOptionFilter(), "Select the Element to match Rules f̲r̲o̲m̲.");
            if (srcRef == null) return Result.Cancelled;
            var source = doc.GetElement(srcRef);
            // SameCategoryFilter limits targets to the source's category; the source itself can be
            // picked again but is skipped below.
            var targets = UserInput.SelectElems(uidoc, new SameCategoryFilter(source), "Select Element(s) to match Rules t̲o̲.", false);
            if (targets == null || targets.Count < 1) return Result.Cancelled;

            // These eight schemas are the rule kinds that are matched; a schema not in this list
            // is neither copied nor removed.
            var schemas = new List<SchemaDto>
            {
                SchemaProvider.ObjectOptionSchema(), SchemaProvider.PropertyOptionSchema(), SchemaProvider.TextOptionSchema(),
                SchemaProvider.TransformOptionSchema(), SchemaProvider.ScopeBoxOptionSchema(), SchemaProvider.GlobalParameterOptionSchema(),
                SchemaProvider.ExtOpeningAutoDimSchema(), SchemaProvider.IntAutoDimWallInstanceOverridesSchema()
            };
            var sourceDao = ElementDaoFactory.Create(source);
            using (var t = new Transaction(doc, "Match Rules"))
            {
                t.Start();
                // Skipping by id means that picking the source as a target changes nothing.
                foreach (var target in targets.Where(e => e.Id != source.Id))
                {
                    var targetDao = ElementDaoFactory.Create(target);
                    foreach (var schema in schemas)
                    {
                        // For each schema, a valid source entity overwrites the target's; an
                        // absent one deletes the target's if it has one. For example, a source
                        // with only object options leaves a target with those object options and
                        // no transform or auto dimension data.
                        var entity = sourceDao.GetEntity(schema);
                        if (entity.IsValid()) targetDao.SetEntity(entity);
                        else if (targetDao.GetEntity(schema).IsValid()) targetDao.DeleteEntity(schema);
                    }
                }
                // Labels are deleted inside the same transaction, so an exception before Commit
                // rolls back both the rule changes and the label removal.
                OptionLabelTools.DeleteAllOptionLabels(doc, doc.ActiveView);
                t.Commit();
            }
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(MatchRules)}", ex);
            return Result.Failed;
        }
        return Result.Succeeded;
    }

    /// <summary>Elements of the source element's category.</summary>
    private sealed class SameCategoryFilter : ISelectionFilter
    {
        /// <summary>
        /// Null when the source has no category, in which case the filter allows nothing.
        /// </summary>
        private readonly ElementId categoryId;
        public SameCategoryFilter(Element source) { categoryId = source.Category?.Id; }
        /// <summary>
        /// ElementId overloads ==, so this compares id values, not references.
        /// </summary>
        public bool AllowElement(Element elem) => categoryId != null && elem.Category != null && elem.Category.Id == categoryId;
        /// <summary>
        /// References are refused, so only whole elements can be picked.
        /// </summary>
        public bool AllowReference(Reference reference, XYZ position) => false;
    }
}

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class ConvertRdoToGarbeRen : IExternalCommand
{
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Utilities - RDO Converter");
            var uiapp = commandData.Application;
            // The orchestrator's result is returned as is; only an exception becomes Failed.
            return new RdoConverterOrchestrator(uiapp).Run(uiapp.ActiveUIDocument.Document);
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(ConvertRdoToGarbeRen)}", ex);
            return Result.Failed;
        }
    }
}

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class CreateMasterProjectFromBaseplan : IExternalCommand
{
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            // Logged under the Option Assistant name rather than Utilities; the orchestrator's
            // result is returned as is.
            Logger.LogEvent("Option - Option Assistant");
            var uiapp = commandData.Application;
            return new MasterProjectOrchestrator(uiapp).Run(uiapp.ActiveUIDocument.Document);
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(CreateMasterProjectFromBaseplan)}", ex);
            return Result.Failed;
        }
    }
}
