/*
 * Three commands manage the rule data that elements carry as Revit extensible storage entities.
 * Copy With Rules and Copy Without Rules both need a garberen.xml file. They take the selection
 * from the active view or ask for one, read an offset from the shared copy dialog on
 * ExtApp.thisApp or from two picked points, and copy the elements in one transaction. A second
 * transaction then walks the copies: with rules, each rule entity is written back, scope boxes are
 * renamed and reminders shown; without rules, each entity is deleted and option labels are
 * cleared. Remove Rules deletes the same entities from the selection without copying.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Electrical;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Interop;

namespace GarbeRen.Revit.Commands;

/// <summary>
/// Copies the chosen elements by an offset and keeps their rule entities on the copies; if no
/// offset results, nothing is copied and Succeeded is returned.
/// </summary>
[Transaction(TransactionMode.Manual)]
[Regeneration(RegenerationOption.Manual)]
public class CopyWithRules : IExternalCommand
{
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Utilities - Copy With Rules");
            var doc = commandData.Application.ActiveUIDocument.Document;
            var uiDoc = new UIDocument(doc);
            var name = GarbeRenDefaults.GetGarbeRenXML(doc);
            // The tool runs only when the project points at an existing garberen.xml file.
            // Otherwise a message points to the settings tool and the command still returns
            // Succeeded.
            if (!string.IsNullOrEmpty(name) && System.IO.File.Exists(name))
            {
                // Elements already selected in the active view are used first; only with none
                // selected is the user asked to pick, and a null or empty pick returns Cancelled.
                var selection = ProjectTools.GetSelectionFromActiveView(uiDoc);
                if (selection.Count < 1)
                    selection = UserInput.SelectElems(uiDoc, new SelObjectOptionFilter(), "Select Element(s) to Copy",
                        false);

                if (selection == null) return Result.Cancelled;
                if (selection.Count < 1) return Result.Cancelled;

                var eventTitle = "Copy With Rules";
                // The dialog is read afterwards through ExtApp.thisApp.CopyDialog; its X, Y, Z,
                // Cancel, valuesSaved and PickPoints values decide the offset below.
                ExtApp.thisApp.ShowCopyDialog(commandData.Application, eventTitle, selection.Count);

                var optWindow = new EditPropertyOpt(doc.ActiveView);

                // Each dialog value goes through FromDisplayToInchesDouble and is then divided by
                // 12, giving feet, Revit's internal length unit; a value that converts to 24
                // inches gives an offset of 2 on that axis.
                var offsetPoint = new XYZ(ConverterUnit
                        .FromDisplayToInchesDouble(ExtApp.thisApp.CopyDialog.X.UserInputTypeDouble, doc.DisplayUnitSystem,
                            UnitTypeId.Millimeters) / 12,
                    ConverterUnit.FromDisplayToInchesDouble(ExtApp.thisApp.CopyDialog.Y.UserInputTypeDouble,
                        doc.DisplayUnitSystem, UnitTypeId.Millimeters) / 12,
                    ConverterUnit.FromDisplayToInchesDouble(ExtApp.thisApp.CopyDialog.Z.UserInputTypeDouble,
                        doc.DisplayUnitSystem, UnitTypeId.Millimeters) / 12);
                // Cancelling zeroes all three dialog values, which makes the all-zero test below
                // drop the offset; the zeros also stay on the shared dialog object.
                if (ExtApp.thisApp.CopyDialog.Cancel)
                {
                    ExtApp.thisApp.CopyDialog.X.UserInputTypeDouble = 0;
                    ExtApp.thisApp.CopyDialog.Y.UserInputTypeDouble = 0;
                    ExtApp.thisApp.CopyDialog.Z.UserInputTypeDouble = 0;
                }

                // An offset is dropped when all three values are zero or when the dialog values
                // were not saved; with no offset the copy block below is skipped and the command
                // ends with Succeeded.
                if (ExtApp.thisApp.CopyDialog.X.UserInputTypeDouble == 0 && ExtApp.thisApp.CopyDialog.Y.UserInputTypeDouble == 0 && ExtApp.thisApp.CopyDialog.Z.UserInputTypeDouble == 0)
                    offsetPoint = null;

                if (!ExtApp.thisApp.CopyDialog.valuesSaved)
                    offsetPoint = null;

                // Picked points replace any offset, even one dropped above: the offset is
                // destination minus base, so picking (0,0,0) then (10,5,0) copies by (10,5,0).
                if (ExtApp.thisApp.CopyDialog.PickPoints)
                {
                    var basePoint = UserInput.PickPoint(uiDoc, "Select Element(s) to Copy From");
                    var destPoint = UserInput.PickPoint(uiDoc, "Select Element(s) to Copy To");
                    offsetPoint = new XYZ(destPoint.X - basePoint.X, destPoint.Y - basePoint.Y, destPoint.Z - basePoint.Z);
                }

                var selectionIds = new List<ElementId>();
                ICollection<ElementId> copiedIds = new List<ElementId>();

                var objOptSchema = SchemaProvider.PropertyOptionSchema();
                var conOptSchema = SchemaProvider.PropertyOptionConditionSchema();
                var propertyOptions = new List<PropertyOpt>();

                foreach (var element in selection) selectionIds.Add(element.Id);
                // The source elements are selected and the view refreshed before copying, so they
                // show as selected while the dialog work finishes.
                uiDoc.Selection.SetElementIds(selectionIds);
                uiDoc.RefreshActiveView();
                if (offsetPoint != null)
                {
                    // The copy is committed in its own transaction before the rules pass, so
                    // copying and rule handling are two separate undo steps.
                    using (var t = new Transaction(doc, "Copy without rules"))
                    {
                        t.Start();
                        // CopyElements places the copies at offsetPoint from the sources and
                        // returns their new ids; the selection is set to these ids so the copies
                        // can be read back below.
                        copiedIds = ElementTransformUtils.CopyElements(doc, selectionIds, offsetPoint);
                        commandData.Application.ActiveUIDocument.Selection.SetElementIds(copiedIds);
                        t.Commit();
                    }

                    uiDoc.Selection.SetElementIds(copiedIds);
                    uiDoc.RefreshActiveView();

                    // The copies are read back through the active view selection, which now holds
                    // copiedIds.
                    var copiedElements = ProjectTools.GetSelectionFromActiveView(uiDoc);

                    // Each rule kind is a separate schema; all eight are looked up once before the
                    // loop.
                    var objOptionSchema = SchemaProvider.ObjectOptionSchema();
                    var objPropertyOptionSchema = SchemaProvider.PropertyOptionSchema();
                    var objTextOptionSchema = SchemaProvider.TextOptionSchema();
                    var objTransformOptionSchema = SchemaProvider.TransformOptionSchema();
                    var scopeBoxOptionSchema = SchemaProvider.ScopeBoxOptionSchema();
                    var globalParameterSchema = SchemaProvider.GlobalParameterOptionSchema();
                    var extOpeningAutoDimSchema = SchemaProvider.ExtOpeningAutoDimSchema();
                    var intAutoDimOverridesSchema = SchemaProvider.IntAutoDimWallInstanceOverridesSchema();

                    // If reading the selection gave nothing, the user is asked to pick; a null or
                    // empty result returns Cancelled.
                    if (copiedElements.Count < 1) copiedElements = UserInput.SelectElems(uiDoc, new SelObjectOptionFilter(), "Select Element(s) to Copy", false);
                    if (copiedElements == null) return Result.Cancelled;
                    if (copiedElements.Count < 1) return Result.Cancelled;

                    // All rule updates for every copy share one transaction, so an exception that
                    // escapes the loop disposes it uncommitted and rolls them all back together.
                    using (var t = new Transaction(doc, "Copy With Rules"))
                    {
                        t.Start();
                        var index = 0;
                        // These flags record whether any copy carried a transform or scope box
                        // rule; each reminder below is shown at most once per run, after the
                        // commit.
                        bool hasPointChanged = false;
                        bool hasAxisChanged = false;
                        foreach (var element in copiedElements)
                        {
                            // Each copy is its own source, because the copy carries over every
                            // schema entity of the element it was copied from.
                            var original = element;
                            var elemDao = ElementDaoFactory.Create(element);
                            var originalDao = ElementDaoFactory.Create(original);

                            // Only entities the copy already holds are written, so a copy without
                            // a given rule kind stays without it.
                            if (elemDao.GetEntity(objOptionSchema).IsValid())
                                elemDao.SetEntity(originalDao.GetEntity(objOptionSchema));
                            if (elemDao.GetEntity(objPropertyOptionSchema).IsValid())
                                elemDao.SetEntity(originalDao.GetEntity(objPropertyOptionSchema));
                            if (elemDao.GetEntity(objTextOptionSchema).IsValid())
                                elemDao.SetEntity(originalDao.GetEntity(objTextOptionSchema));
                            // A transform rule sets hasAxisChanged, which triggers the axis
                            // reminder after the commit.
                            if (elemDao.GetEntity(objTransformOptionSchema).IsValid())
                            {
                                elemDao.SetEntity(originalDao.GetEntity(objTransformOptionSchema));
                                hasAxisChanged = true;
                            }
                            // A scope box rule sets hasPointChanged and renames the copy from the
                            // Rule text of its option's first condition.
                            if (elemDao.GetEntity(scopeBoxOptionSchema).IsValid())
                            {
                                elemDao.SetEntity(originalDao.GetEntity(scopeBoxOptionSchema));
                                hasPointChanged = true;
                                var cancel = false;
                                var i = 0;
                                // The counter starts at 1 for each element and rises each time
                                // a rule with valid characters gives a refused name. If the name
                                // ending in (1) is refused, (2) is tried next, and the first
                                // accepted name is kept. Any other failure ends the loop.
                                while (!cancel)
                                {
                                    var scopeOpt = OptionTools.GetScopeBoxOptionForEdit(doc, element);
                                    // The when filter retries only on a Revit ArgumentException
                                    // while the rule is itself a valid name. Any other exception,
                                    // including that ArgumentException when the rule is not a
                                    // valid name, falls to the general catch, which logs it and
                                    // leaves cancel true so the loop ends. An OverflowException
                                    // from checked, after int.MaxValue refused names, ends it the
                                    // same way.
                                    try
                                    {
                                        // cancel is set before the rename, so only the retry catch
                                        // can keep the loop going.
                                        cancel = true;
                                        i = checked(i + 1);
                                        element.Name = scopeOpt.Conditions[0].Rule + " (" + i + ")";
                                    }
                                    catch (Autodesk.Revit.Exceptions.ArgumentException ex) when (NamingUtils.IsValidName(scopeOpt.Conditions[0].Rule))
                                    {
                                        Logger.LogWarning(ex);
                                        cancel = false;
                                    }
                                    catch (Exception ex)
                                    {
                                        Logger.LogWarning(ex);
                                    }
                                }
                            }
                            // The remaining rule kinds are rewritten the same way when present.
                            if (elemDao.GetEntity(globalParameterSchema).IsValid())
                                elemDao.SetEntity(originalDao.GetEntity(globalParameterSchema));
                            if (elemDao.GetEntity(extOpeningAutoDimSchema).IsValid())
                                elemDao.SetEntity(originalDao.GetEntity(extOpeningAutoDimSchema));
                            if (elemDao.GetEntity(intAutoDimOverridesSchema).IsValid())
                                elemDao.SetEntity(originalDao.GetEntity(intAutoDimOverridesSchema));
                            index++;
                        }

                        // The reminders appear only after the commit, so the renamed and moved
                        // copies are already in the document when the user reads them.
                        t.Commit();
                        if (hasPointChanged)
                            System.Windows.MessageBox.Show("Make sure to reset your 'From' location as the scope box has been moved.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information);
                        if (hasAxisChanged)
                            System.Windows.MessageBox.Show("Make sure to reset your 'Axis' location as the element is not in the same location.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information);
                    }
                }
            }
            else
            {
                System.Windows.MessageBox.Show(
                    "Please use GarbeRen Settings tool to establish garberen.xml file prior to using this tool.",
                    "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information);
            }
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($@"Unhandled exception in {nameof(CopyWithRules)}", ex);
            return Result.Failed;
        }

        return Result.Succeeded;
    }
}

/// <summary>
/// Copies the chosen elements the same way as Copy With Rules, then strips every rule entity from
/// the copies, so the sources keep their rules and the copies carry none.
/// </summary>
[Transaction(TransactionMode.Manual)]
[Regeneration(RegenerationOption.Manual)]
public class CopyWithOutRules : IExternalCommand
{
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Utilities - Copy Without Rules");
            var doc = commandData.Application.ActiveUIDocument.Document;
            var uiDoc = new UIDocument(doc);
            var name = GarbeRenDefaults.GetGarbeRenXML(doc);
            // Same garberen.xml check as Copy With Rules: without the file, a message points to
            // the settings tool and Succeeded is returned.
            if (!string.IsNullOrEmpty(name) && System.IO.File.Exists(name))
            {
                // The active view selection is used first, else a prompt; a null or empty result
                // returns Cancelled.
                var selection = ProjectTools.GetSelectionFromActiveView(uiDoc);
                if (selection.Count < 1)
                    selection = UserInput.SelectElems(uiDoc, new SelObjectOptionFilter(), "Select Element(s) to Copy",
                        false);
                if (selection == null)
                    return Result.Cancelled;
                if (selection.Count < 1)
                    return Result.Cancelled;

                var eventTitle = "Copy Without Rules";
                ExtApp.thisApp.ShowCopyDialog(commandData.Application, eventTitle, selection.Count);

                var optWindow = new EditPropertyOpt(doc.ActiveView);

                // Offset in feet from the dialog values, as in Copy With Rules: each value is
                // converted to inches, then divided by 12.
                var offsetPoint = new XYZ(ConverterUnit
                        .FromDisplayToInchesDouble(ExtApp.thisApp.CopyDialog.X.UserInputTypeDouble, doc.DisplayUnitSystem,
                            UnitTypeId.Millimeters) / 12,
                    ConverterUnit.FromDisplayToInchesDouble(ExtApp.thisApp.CopyDialog.Y.UserInputTypeDouble,
                        doc.DisplayUnitSystem, UnitTypeId.Millimeters) / 12,
                    ConverterUnit.FromDisplayToInchesDouble(ExtApp.thisApp.CopyDialog.Z.UserInputTypeDouble,
                        doc.DisplayUnitSystem, UnitTypeId.Millimeters) / 12);
                if (ExtApp.thisApp.CopyDialog.Cancel)
                {
                    ExtApp.thisApp.CopyDialog.X.UserInputTypeDouble = 0;
                    ExtApp.thisApp.CopyDialog.Y.UserInputTypeDouble = 0;
                    ExtApp.thisApp.CopyDialog.Z.UserInputTypeDouble = 0;
                }

                // No offset is used when the dialog was cancelled, all values are zero or the
                // values were not saved; then nothing is copied.
                if (ExtApp.thisApp.CopyDialog.X.UserInputTypeDouble == 0 && ExtApp.thisApp.CopyDialog.Y.UserInputTypeDouble == 0 && ExtApp.thisApp.CopyDialog.Z.UserInputTypeDouble == 0)
                    offsetPoint = null;

                if (!ExtApp.thisApp.CopyDialog.valuesSaved)
                    offsetPoint = null;

                // Picked points override all of that and give destination minus base.
                if (ExtApp.thisApp.CopyDialog.PickPoints)
                {
                    var basePoint = UserInput.PickPoint(uiDoc, "Select Element(s) to Copy From");
                    var destPoint = UserInput.PickPoint(uiDoc, "Select Element(s) to Copy To");
                    offsetPoint = new XYZ(destPoint.X - basePoint.X, destPoint.Y - basePoint.Y, destPoint.Z - basePoint.Z);
                }

                var selectionIds = new List<ElementId>();
                ICollection<ElementId> copiedIds = new List<ElementId>();

                var objOptSchema = SchemaProvider.PropertyOptionSchema();
                var conOptSchema = SchemaProvider.PropertyOptionConditionSchema();
                var propertyOptions = new List<PropertyOpt>();

                foreach (var element in selection) selectionIds.Add(element.Id);
                uiDoc.Selection.SetElementIds(selectionIds);
                uiDoc.RefreshActiveView();
                // Both phases mirror Copy With Rules: the copy is committed on its own, and then
                // the copies are read back from the selection.
                if (offsetPoint != null)
                {
                    using (var t = new Transaction(doc, "Copy without rules"))
                    {
                        t.Start();
                        copiedIds = ElementTransformUtils.CopyElements(doc, selectionIds, offsetPoint);
                        commandData.Application.ActiveUIDocument.Selection.SetElementIds(copiedIds);
                        t.Commit();
                    }

                    uiDoc.Selection.SetElementIds(copiedIds);
                    uiDoc.RefreshActiveView();

                    // If reading back gives nothing, the user is asked to pick; a null or empty
                    // result returns Cancelled.
                    var copiedElements = ProjectTools.GetSelectionFromActiveView(uiDoc);

                    var objOptionSchema = SchemaProvider.ObjectOptionSchema();
                    var objPropertyOptionSchema = SchemaProvider.PropertyOptionSchema();
                    var objTextOptionSchema = SchemaProvider.TextOptionSchema();
                    var objTransformOptionSchema = SchemaProvider.TransformOptionSchema();
                    var scopeBoxOptionSchema = SchemaProvider.ScopeBoxOptionSchema();
                    var globalParameterSchema = SchemaProvider.GlobalParameterOptionSchema();
                    var extOpeningAutoDimSchema = SchemaProvider.ExtOpeningAutoDimSchema();
                    var intAutoDimOverridesSchema = SchemaProvider.IntAutoDimWallInstanceOverridesSchema();

                    if (copiedElements.Count < 1)
                        copiedElements = UserInput.SelectElems(uiDoc, new SelObjectOptionFilter(), "Select Element(s) to Copy",
                            false);
                    if (copiedElements == null)
                        return Result.Cancelled;
                    if (copiedElements.Count < 1)
                        return Result.Cancelled;

                    // Deleting the rule entities of every copy and clearing the labels run in one
                    // transaction, so they commit or roll back together.
                    using (var t = new Transaction(doc, "Copy Without Rules"))
                    {
                        t.Start();
                        var index = 0;
                        foreach (var element in copiedElements)
                        {
                            // Each copy is its own source, because the copy carries over every
                            // schema entity of the element it was copied from.
                            var original = element;
                            var elemDao = ElementDaoFactory.Create(element);
                            var originalDao = ElementDaoFactory.Create(original);

                            // Each entity is deleted only when present, so a copy lacking a rule
                            // kind is skipped for that kind.
                            if (elemDao.GetEntity(objOptionSchema).IsValid())
                                elemDao.DeleteEntity(objOptionSchema);
                            if (elemDao.GetEntity(objPropertyOptionSchema).IsValid())
                                elemDao.DeleteEntity(objPropertyOptionSchema);
                            if (elemDao.GetEntity(objTextOptionSchema).IsValid())
                                elemDao.DeleteEntity(objTextOptionSchema);
                            if (elemDao.GetEntity(objTransformOptionSchema).IsValid())
                                elemDao.DeleteEntity(objTransformOptionSchema);
                            if (elemDao.GetEntity(scopeBoxOptionSchema).IsValid())
                            {
                                // The scope box entity is kept until the rename because the new
                                // name is built from its rule. It is deleted only after the rename.
                                elemDao.SetEntity(originalDao.GetEntity(scopeBoxOptionSchema));
                                var cancel = false;
                                var i = 0;
                                // This is the same renaming loop as in Copy With Rules: a refused
                                // name with a valid rule tries the next counter, and any other
                                // failure stops the loop.
                                while (!cancel)
                                {
                                    var scopeOpt = OptionTools.GetScopeBoxOptionForEdit(doc, element);
                                    try
                                    {
                                        cancel = true;
                                        i = checked(i + 1);
                                        element.Name = scopeOpt.Conditions[0].Rule + " (" + i + ")";
                                    }
                                    catch (Autodesk.Revit.Exceptions.ArgumentException ex) when (NamingUtils.IsValidName(scopeOpt.Conditions[0].Rule))
                                    {
                                        Logger.LogWarning(ex);
                                        cancel = false;
                                    }
                                    catch (Exception ex)
                                    {
                                        Logger.LogWarning(ex);
                                    }
                                }

                                // After the rename loop ends, whether or not a name was accepted,
                                // the scope box entity is removed like the others.
                                elemDao.DeleteEntity(scopeBoxOptionSchema);
                            }

                            if (elemDao.GetEntity(globalParameterSchema).IsValid())
                                elemDao.DeleteEntity(globalParameterSchema);
                            if (elemDao.GetEntity(extOpeningAutoDimSchema).IsValid())
                                elemDao.DeleteEntity(extOpeningAutoDimSchema);
                            if (elemDao.GetEntity(intAutoDimOverridesSchema).IsValid())
                                elemDao.DeleteEntity(intAutoDimOverridesSchema);
                            index++;
                        }

                        // DeleteAllOptionLabels is called for the active view before the commit,
                        // so the labels go away in the same undo step as the rules.
                        OptionLabelTools.DeleteAllOptionLabels(doc, doc.ActiveView);
                        t.Commit();
                    }
                }
            }
            else
            {
                System.Windows.MessageBox.Show(
                    "Please use GarbeRen Settings tool to establish garberen.xml file prior to using this tool.",
                    "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information);
            }
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($@"Unhandled exception in {nameof(CopyWithOutRules)}", ex);
            return Result.Failed;
        }

        return Result.Succeeded;
    }
}

/// <summary>
/// Removes every stored rule schema from the selected elements. Unlike the copy commands, it does
/// not require a garberen.xml file.
/// </summary>
[Transaction(TransactionMode.Manual)]
[Regeneration(RegenerationOption.Manual)]
public class RemoveRules : IExternalCommand
{
    /// <summary>
    /// Works on the selection in place: nothing is copied and no offset is asked for.
    /// </summary>
    public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Utilities - Remove Rules");
            var doc = commandData.Application.ActiveUIDocument.Document;
            var uiDoc = new UIDocument(doc);

            // The eight rule schemas are looked up once and reused for every element.
            var objOptionSchema = SchemaProvider.ObjectOptionSchema();
            var objPropertyOptionSchema = SchemaProvider.PropertyOptionSchema();
            var objTextOptionSchema = SchemaProvider.TextOptionSchema();
            var objTransformOptionSchema = SchemaProvider.TransformOptionSchema();
            var scopeBoxOptionSchema = SchemaProvider.ScopeBoxOptionSchema();
            var globalParameterSchema = SchemaProvider.GlobalParameterOptionSchema();
            var extOpeningAutoDimSchema = SchemaProvider.ExtOpeningAutoDimSchema();
            var intAutoDimOverridesSchema = SchemaProvider.IntAutoDimWallInstanceOverridesSchema();

            // The current active view selection is used first, else a prompt; a null or empty
            // result returns Cancelled before any transaction starts.
            var selectedElements = ProjectTools.GetSelectionFromActiveView(uiDoc);
            if (selectedElements.Count < 1)
                selectedElements = UserInput.SelectElems(uiDoc, new SelObjectOptionFilter(), "Select Element(s) to Remove Rules f̲r̲o̲m̲.",
                    false);
            if (selectedElements == null)
                return Result.Cancelled;
            if (selectedElements.Count < 1)
                return Result.Cancelled;

            // One transaction covers every element and the label cleanup, so Remove Rules is a
            // single undo step.
            using (var t = new Transaction(doc, "Remove Rules"))
            {
                t.Start();
                foreach (var element in selectedElements)
                {
                    var elemDao = ElementDaoFactory.Create(element);

                    // Each entity kind is deleted only where the element holds a valid one;
                    // elements without rules pass through unchanged.
                    if (elemDao.GetEntity(objOptionSchema).IsValid())
                        elemDao.DeleteEntity(objOptionSchema);
                    if (elemDao.GetEntity(objPropertyOptionSchema).IsValid())
                        elemDao.DeleteEntity(objPropertyOptionSchema);
                    if (elemDao.GetEntity(objTextOptionSchema).IsValid())
                        elemDao.DeleteEntity(objTextOptionSchema);
                    if (elemDao.GetEntity(objTransformOptionSchema).IsValid())
                        elemDao.DeleteEntity(objTransformOptionSchema);
                    if (elemDao.GetEntity(scopeBoxOptionSchema).IsValid())
                        elemDao.DeleteEntity(scopeBoxOptionSchema);
                    if (elemDao.GetEntity(globalParameterSchema).IsValid())
                        elemDao.DeleteEntity(globalParameterSchema);
                    if (elemDao.GetEntity(extOpeningAutoDimSchema).IsValid())
                        elemDao.DeleteEntity(extOpeningAutoDimSchema);
                    if (elemDao.GetEntity(intAutoDimOverridesSchema).IsValid())
                        elemDao.DeleteEntity(intAutoDimOverridesSchema);
                }

                // Option labels for the active view are cleared before the commit, even when no
                // selected element had a rule.
                OptionLabelTools.DeleteAllOptionLabels(doc, doc.ActiveView);
                t.Commit();
            }
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($@"Unhandled exception in {nameof(RemoveRules)}", ex);
            return Result.Failed;
        }

        return Result.Succeeded;
    }
}
