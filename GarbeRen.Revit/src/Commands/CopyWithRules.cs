/*
 * Copies the selected elements by an offset, then writes each copy's extensible-storage option
 * entities back onto it and renames copies that carry a scope box option. Execute only proceeds
 * when the settings XML path resolves to an existing file. It takes the active view's selection or
 * prompts for one, then reads a translation from the shared copy dialog on ExtApp or from two
 * picked points. The copy runs in its own committed transaction, and the copies are then
 * reselected, read back and processed in a second transaction. After that, up to two reminder
 * messages appear. Any exception is logged and turns the result into Cancelled.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Tools.Admin;
using GarbeRen.Revit.Tools.Autodim;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Services.Gnb;
using GarbeRen.Revit.Services.Settings;
using GarbeRen.Revit.Services.Settings.Autodim;
using GarbeRen.Revit.Services.Settings.Macro;
using GarbeRen.Revit.Services.Shared;
using GarbeRen.Revit.Services.Shared.CopyUtility;
using GarbeRen.Revit.Views;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows;
using GarbeRen.Revit.Controllers.Revit;

namespace GarbeRen.Revit.Commands
{
    /// <summary>
    /// Manual transaction mode means Revit opens no transaction for the command, so every model
    /// change below has to sit inside one of the two transactions the command starts and commits
    /// itself.
    /// </summary>
    [Transaction(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]

    public class CopyWithRules : IExternalCommand
    {

        /// <summary>
        /// Returns Succeeded also when the XML file is missing or when no offset survives the
        /// checks, in which cases nothing is copied. Cancelled comes from an empty or cancelled
        /// selection, an empty read-back of the copies, or any exception.
        /// </summary>
        public Result Execute(ExternalCommandData commandData, ref string message, Autodesk.Revit.DB.ElementSet elements)
        {

            try
            {
                Logger.LogEvent("Utilities - Copy With Rules");
                
                Document doc = commandData.Application.ActiveUIDocument.Document;
                UIDocument uiDoc = new UIDocument(doc);
                // The path is only tested, not read, here: an empty path or one whose file does
                // not exist sends control to the message box in the else branch instead of running
                // the copy.
                string garbeRenXmlFilePath = GarbeRenDefaults.GetGarbeRenXML(doc);

                if (!string.IsNullOrEmpty(garbeRenXmlFilePath) && File.Exists(garbeRenXmlFilePath))
                {
                    // The active view's selection is used whenever it holds at least one element;
                    // only otherwise is the user prompted, with SelObjectOptionFilter limiting
                    // what can be picked.
                    List<Autodesk.Revit.DB.Element> selElems = ProjectTools.GetSelectionFromActiveView(uiDoc, default(BuiltInCategory));
                    if (selElems.Count < 1) selElems = UserInput.SelectElems(uiDoc, new SelObjectOptionFilter(), "Select Element(s) to Copy", false);
                    // A null list stands for a cancelled prompt and an empty one for nothing
                    // picked; both end the command before the copy dialog opens.
                    if (selElems == null) return Result.Cancelled;
                    if (selElems.Count < 1) return Result.Cancelled;
                    // The command name and the count of selected elements are handed to the shared
                    // copy dialog, and its results are read afterwards from
                    // ExtApp.thisApp.CopyDialog rather than returned.
                    string commandName = "Copy With Rules";
                    //initial copy dialog
                    ExtApp.thisApp.ShowCopyDialog(commandData.Application, commandName, selElems.Count);
                    //set input form
                    EditPropertyOpt view = new EditPropertyOpt(doc.ActiveView);
                    //get xyz from form.
                    XYZ transform = new XYZ(ConverterUnit.FromDisplayToInchesDouble(ExtApp.thisApp.CopyDialog.X.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters) / 12.0, ConverterUnit.FromDisplayToInchesDouble(ExtApp.thisApp.CopyDialog.Y.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters) / 12.0, ConverterUnit.FromDisplayToInchesDouble(ExtApp.thisApp.CopyDialog.Z.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters) / 12.0);
                    
                    //reset the transform values if canceled.
                    if (ExtApp.thisApp.CopyDialog.Cancel)
                    {
                        // The stored values are cleared after the offset was already built, and
                        // the all-zero check below then nulls transform. A cancelled dialog
                        // therefore copies nothing unless point picking is on, and the shared
                        // dialog object keeps these zeros afterwards.
                        ExtApp.thisApp.CopyDialog.X.UserInputTypeDouble = 0;
                        ExtApp.thisApp.CopyDialog.Y.UserInputTypeDouble = 0;
                        ExtApp.thisApp.CopyDialog.Z.UserInputTypeDouble = 0;                        
                    }
                    //Throw check to ensure no accidental input in form gets it to initiate a copy with 0 coords.
                    if ((ExtApp.thisApp.CopyDialog.X.UserInputTypeDouble == 0 && ExtApp.thisApp.CopyDialog.Y.UserInputTypeDouble == 0 && ExtApp.thisApp.CopyDialog.Z.UserInputTypeDouble == 0)) transform = null;
                    // Besides the all-zero case, the offset is also dropped when the dialog
                    // reports its values as not saved. Each axis was divided by 12 to turn the
                    // helper's inch result into feet, Revit's internal length unit, so a result of
                    // 120 gives 10.
                    if (!ExtApp.thisApp.CopyDialog.valuesSaved) transform = null;
                    // When PickPoints is set, the picked offset replaces whatever the dialog
                    // produced, even a null one, so the cancel, zero and unsaved checks above do
                    // not apply to it.
                    if (ExtApp.thisApp.CopyDialog.PickPoints)
                    {
                        // The order of the two picks matters: the first point is the origin and
                        // the second the target, and swapping them reverses the direction of the
                        // copy.
                        var pt1 = UserInput.PickPoint(uiDoc, "Select Element(s) to Copy From");
                        var pt2 = UserInput.PickPoint(uiDoc, "Select Element(s) to Copy To");
                        // Picking (1, 2, 0) and then (4, 2, 0) gives an offset of (3, 0, 0); a
                        // zero offset from two identical points is not nulled here and still
                        // reaches the copy.
                        transform = new XYZ(pt2.X - pt1.X, pt2.Y - pt1.Y, pt2.Z - pt1.Z);
                    }

                    List<ElementId> cutElements = new List<ElementId>();
                    List<ElementId> copyElements = new List<ElementId>();
                    SchemaDto schemaPropertyOpt = SchemaProvider.PropertyOptionSchema();
                    SchemaDto schemaPropertyRule = SchemaProvider.PropertyOptionConditionSchema();
                    List<PropertyOpt> ruleList = new List<PropertyOpt>();



                    // The ids of the source elements are gathered so that they can be selected and
                    // passed to CopyElements as one collection.
                    foreach (Autodesk.Revit.DB.Element elem in selElems)
                    {
                        cutElements.Add(elem.Id);    /// Capture all Elements selected to process in Revit route.
                    }
                    // Selecting the source ids and refreshing shows the user which elements are
                    // being processed. This happens even when transform is null and the command
                    // then ends without copying.
                    uiDoc.Selection.SetElementIds(cutElements);
                    uiDoc.RefreshActiveView();
                    //initiate a copy of the elements to get them before we remove all the elements.
                    if (transform != null)
                    {
                        ICollection<ElementId> pasteElements;
                        // The copy is committed in its own transaction before the rule pass, so
                        // the pasted elements exist in the model when the second transaction reads
                        // and edits them.
                        using (Autodesk.Revit.DB.Transaction copytransaction = new Autodesk.Revit.DB.Transaction(doc, "Copy without rules"))
                        {
                            copytransaction.Start();
                            {
                                // CopyElements translates every source by the same offset and
                                // returns the ids of the new elements, not of the sources.
                                pasteElements = ElementTransformUtils.CopyElements(doc, cutElements, transform);
                                commandData.Application.ActiveUIDocument.Selection.SetElementIds(pasteElements);
                            }
                            copytransaction.Commit();
                        }
                        // The read below takes the active view's selection, so setting it to the
                        // pasted ids here makes copyElems the new copies rather than the sources.
                        uiDoc.Selection.SetElementIds(pasteElements);
                        uiDoc.RefreshActiveView();
                        List<Autodesk.Revit.DB.Element> copyElems = new List<Autodesk.Revit.DB.Element>();
                        copyElems = ProjectTools.GetSelectionFromActiveView(uiDoc, default(BuiltInCategory));
                        // The eight schemas are fetched once, outside the loop; they are the same
                        // set that RemoveRules deletes.
                        SchemaDto schemaObjectOpt = SchemaProvider.ObjectOptionSchema();
                        SchemaDto schemaPropertyOption = SchemaProvider.PropertyOptionSchema();
                        SchemaDto schemaTextOption = SchemaProvider.TextOptionSchema();
                        SchemaDto schemaTransformOption = SchemaProvider.TransformOptionSchema();
                        SchemaDto schemaScopeBoxOpt = SchemaProvider.ScopeBoxOptionSchema();
                        SchemaDto schemaGlobalParamOpt = SchemaProvider.GlobalParameterOptionSchema();
                        SchemaDto schemaExtOpeningAutoDimOpt = SchemaProvider.ExtOpeningAutoDimSchema();
                        SchemaDto schemaIntAutoDimWallInstanceOverridesOpt = SchemaProvider.IntAutoDimWallInstanceOverridesSchema();


                        // If the read-back finds nothing, the user is asked to pick the copies
                        // with the same filter; a cancelled or empty pick ends with Cancelled
                        // before the rule transaction starts.
                        if (copyElems.Count < 1) copyElems = UserInput.SelectElems(uiDoc, new SelObjectOptionFilter(), "Select Element(s) to Copy", false);
                        if (copyElems == null) return Result.Cancelled;
                        if (copyElems.Count < 1) return Result.Cancelled;
                        //reset selection. Break cause reselect the cut elements                
                        using (Autodesk.Revit.DB.Transaction transaction = new Autodesk.Revit.DB.Transaction(doc, "Copy With Rules"))
                        {
                            transaction.Start();
                            {
                                int i = 0;
                                // Both flags are only ever set to true inside the loop, so each
                                // reminder is shown at most once per run, however many elements
                                // carried the option.
                                bool showMovedMessage = false;
                                bool showAxisMovedMessage = false;
                                foreach (Autodesk.Revit.DB.Element copyElem in copyElems)
                                {
                                    // Each copy is its own source, because the copies carry over
                                    // every schema entity.
                                    Autodesk.Revit.DB.Element cutElem = copyElem;
                                    IElementDao copyElementDao = ElementDaoFactory.Create(copyElem);
                                    IElementDao cutElementDao = ElementDaoFactory.Create(cutElem);
                                    // Each schema is handled the same way: an entity is written
                                    // back with SetEntity only when it is valid on the copy, so a
                                    // copy without that entity does not get one created.
                                    if (copyElementDao.GetEntity(schemaObjectOpt).IsValid())
                                        copyElementDao.SetEntity(cutElementDao.GetEntity(schemaObjectOpt));
                                    if (copyElementDao.GetEntity(schemaPropertyOption).IsValid())
                                        copyElementDao.SetEntity(cutElementDao.GetEntity(schemaPropertyOption));
                                    if (copyElementDao.GetEntity(schemaTextOption).IsValid())
                                        copyElementDao.SetEntity(cutElementDao.GetEntity(schemaTextOption));
                                    if (copyElementDao.GetEntity(schemaTransformOption).IsValid())
                                    {
                                        copyElementDao.SetEntity(cutElementDao.GetEntity(schemaTransformOption));
                                        // A copy with a transform option raises the axis reminder
                                        // shown after commit.
                                        showAxisMovedMessage = true;
                                    }                                        
                                    if (copyElementDao.GetEntity(schemaScopeBoxOpt).IsValid())
                                    {
                                        copyElementDao.SetEntity(cutElementDao.GetEntity(schemaScopeBoxOpt));
                                        // A copy with a scope box option raises the 'From'
                                        // location reminder and is renamed by the loop below.
                                        showMovedMessage = true;
                                        bool testname = false;
                                        // namecount starts at 0 and is increased before each try,
                                        // so the first name tried ends in " (1)".
                                        int namecount = 0;
                                        // The name is retried as rule plus " (n)", with n counting
                                        // up from 1, until Revit accepts it. For example, "A (1)"
                                        // is already taken, so the next try is "A (2)". A missing rule,
                                        // a rule with characters Revit refuses, or any other failure ends the loop.
                                        while (!testname)
                                        {
                                            // The scope box option is read again on each attempt.
                                            ScopeBoxOpt sb = OptionTools.GetScopeBoxOptionForEdit(doc, copyElem);
                                            try
                                            {
                                                // testname is set to true before the rename, so any
                                                // failure not caught by the filtered handler leaves
                                                // it true and ends the loop.
                                                testname = true;
                                                namecount += 1;
                                                // The suffix is built from the first condition's
                                                // rule only; other conditions, if any, play no part
                                                // in the name.
                                                copyElem.Name = sb.Conditions[0].Rule + " (" + Conversions.ToString(namecount) + ")";
                                            }
                                            catch (Autodesk.Revit.Exceptions.ArgumentException ex) when (NamingUtils.IsValidName(sb.Conditions[0].Rule))
                                            {
                                                // Only an ArgumentException raised while the rule
                                                // itself is a valid Revit name sets testname back to
                                                // false and retries, with namecount already one
                                                // higher.
                                                ProjectData.SetProjectError(ex);
                                                Logger.LogWarning(ex);
                                                testname = false;
                                                ProjectData.ClearProjectError();
                                            }
                                            catch (Exception ex)
                                            {
                                                // Any other failure is logged and, because testname
                                                // stays true, the rename is given up and the copy
                                                // keeps the name it had.
                                                ProjectData.SetProjectError(ex);
                                                Logger.LogWarning(ex);
                                                ProjectData.ClearProjectError();
                                            }
                                        }
                                    }
                                    if (copyElementDao.GetEntity(schemaGlobalParamOpt).IsValid())
                                        copyElementDao.SetEntity(cutElementDao.GetEntity(schemaGlobalParamOpt));
                                    if (copyElementDao.GetEntity(schemaExtOpeningAutoDimOpt).IsValid())
                                        copyElementDao.SetEntity(cutElementDao.GetEntity(schemaExtOpeningAutoDimOpt));
                                    if (copyElementDao.GetEntity(schemaIntAutoDimWallInstanceOverridesOpt).IsValid())
                                        copyElementDao.SetEntity(cutElementDao.GetEntity(schemaIntAutoDimWallInstanceOverridesOpt));

                                    i += 1;
                                }
                                // The commit comes before the message boxes, so the written
                                // entities and new names are in the model while the modal messages
                                // block.
                                transaction.Commit();
                                if (showMovedMessage) MessageBox.Show("Make sure to reset your 'From' location as the scope box has been moved.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information);
                                if (showAxisMovedMessage) MessageBox.Show("Make sure to reset your 'Axis' location as the element is not in the same location.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information);
                            }
                        }

                    }
                }
                else
                {
                    // Shown when the XML path is empty or names no existing file; no selection is
                    // read and the command still returns Succeeded.
                    System.Windows.MessageBox.Show("Please use GarbeRen Settings tool to establish garberen.xml file prior to using this tool.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information);
                }

            }
            catch (Exception ex)
            {
                // The exception is recorded in the Visual Basic runtime's error state while it is
                // logged and cleared afterwards, and the command reports Cancelled instead of
                // letting the exception reach Revit.
                ProjectData.SetProjectError(ex);
                Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(CopyWithRules)}", ex);
                Result result = Result.Cancelled;
                ProjectData.ClearProjectError();
                return result;
            }

            return Result.Succeeded;

        }
    }
}
