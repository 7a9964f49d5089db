/*
 * Wraps each label command in the same steps: log the usage event, take the active document, open
 * a transaction under the given name, run the work, and commit. Any exception is logged as
 * critical and turned into Result.Cancelled. The add path reads the selection and hands it to a
 * delegate from each command class, so one helper serves object, property and linked-file labels.
 * The delete path needs only the schema name that marks the label kind. The Manual transaction
 * mode on every command class is why the helpers must open the transaction themselves.
 */
#nullable disable
using System;
using System.Collections.Generic;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace GarbeRen.Revit.Commands;

// The Label panel's object, property and linked-file buttons, in the manner of the text and
// transform ones: "On" labels the elements selected in the active view, "Off" deletes that kind of
// label in the active view, each in one transaction.

internal static class LabelCommandTools
{
    /// <summary>
    /// The selection is read before the transaction opens, and the delegate alone decides what is
    /// labelled. The false that each caller passes stays inside its own lambda, not in this helper.
    /// </summary>
    internal static Result AddLabels(ExternalCommandData commandData, string eventName, string transactionName, Action<Document, List<Element>> addLabels)
    {
        try
        {
            Logger.LogEvent(eventName);
            Document doc = commandData.Application.ActiveUIDocument.Document;
            // A new UIDocument is built over the same document rather than reusing
            // ActiveUIDocument. Either way, the selection is taken from the active view.
            List<Element> selection = ProjectTools.GetSelectionFromActiveView(new UIDocument(doc));
            using (Transaction t = new Transaction(doc, transactionName))
            {
                t.Start();
                // If the delegate throws, Commit is skipped and disposing the started transaction
                // rolls back the labels made so far, so a partial set is not kept.
                addLabels(doc, selection);
                t.Commit();
            }
        }
        catch (Exception ex)
        {
            // The error goes to the logger, and the command reports Cancelled rather than Failed.
            // The message argument is left unset.
            Logger.HandleAndLogCriticalException($"Unhandled exception in {transactionName}", ex);
            return Result.Cancelled;
        }
        return Result.Succeeded;
    }

    /// <summary>
    /// Ignores the selection. The label kind comes only from labelSchemaName, and the view comes
    /// from doc.ActiveView.
    /// </summary>
    internal static Result DeleteLabels(ExternalCommandData commandData, string eventName, string transactionName, string labelSchemaName)
    {
        try
        {
            Logger.LogEvent(eventName);
            Document doc = commandData.Application.ActiveUIDocument.Document;
            using (Transaction t = new Transaction(doc, transactionName))
            {
                t.Start();
                OptionLabelTools.DeleteOptionLabels(doc, labelSchemaName, doc.ActiveView);
                t.Commit();
            }
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception in {transactionName}", ex);
            return Result.Cancelled;
        }
        return Result.Succeeded;
    }
}

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class AddObjectOptionLabels : IExternalCommand
{
    /// <summary>
    /// The event name goes to the usage log, and the transaction name is what shows in Revit's undo
    /// list.
    /// </summary>
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements) =>
        LabelCommandTools.AddLabels(commandData, "Label - On Object", "Add Object Option Labels", (doc, sel) => OptionLabelTools.AddAllObjectOptionLabels(doc, sel, false));
}

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class DeleteObjectOptionLabels : IExternalCommand
{
    /// <summary>
    /// The object-label schema name is the only thing that separates this command from
    /// DeleteLinkedFileOptionLabels.
    /// </summary>
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements) =>
        LabelCommandTools.DeleteLabels(commandData, "Label - Off Object", "Delete Object Option Labels", MySchemas.nameSchema_ObjectOptionLabel);
}

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class AddPropertyOptionLabels : IExternalCommand
{
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements) =>
        LabelCommandTools.AddLabels(commandData, "Label - On Property", "Add Property Option Labels", (doc, sel) => OptionLabelTools.AddAllPropertyOptionLabels(doc, sel, false));
}

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class AddLinkedFileLabels : IExternalCommand
{
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements) =>
        LabelCommandTools.AddLabels(commandData, "Label - On Linked File", "Add Linked File Option Labels", (doc, sel) => OptionLabelTools.AddAllLinkedFileOptionLabels(doc, sel, false));
}

[Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)]
public class DeleteLinkedFileOptionLabels : IExternalCommand
{
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements) =>
        LabelCommandTools.DeleteLabels(commandData, "Label - Off Linked File", "Delete Linked File Option Labels", MySchemas.nameSchema_LinkedFileOptionLabel);
}
