/*
 * Copies the selected elements by an offset and removes the add-in's stored schema entities from
 * the copies, so the copies carry no option rules. The offset comes from the shared copy dialog on
 * ExtApp.thisApp, or from two picked points. A first transaction makes the copies, which are then
 * selected and read back from the active view. A second transaction deletes each schema entity
 * found on each copy, renames scope box copies from their stored rule, and calls
 * DeleteAllOptionLabels for the active view. Without the settings XML file only a message is
 * shown, and any exception is logged and returns Cancelled.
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
using System.Linq;
using System.IO;
using System.Windows;
using GarbeRen.Revit.Controllers.Revit;

namespace GarbeRen.Revit.Commands
{
    /// <summary>
    /// Manual transaction mode means Revit opens no transaction for this command, so the command
    /// starts and commits its own two transactions below.
    /// </summary>
    [Transaction(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]

    public class CopyWithOutRules : IExternalCommand
    {        
        /// <summary>
        /// Returns Cancelled when no elements are chosen, when no copies can be read back, or on
        /// any exception. It returns Succeeded otherwise, including when the offset ends up null
        /// and nothing is copied.
        /// </summary>
        public Result Execute(ExternalCommandData commandData, ref string message, Autodesk.Revit.DB.ElementSet elements)
        {
            try
            {
                Logger.LogEvent("Utilities - Copy Without Rules");
                Document doc = commandData.Application.ActiveUIDocument.Document;
                UIDocument uiDoc = new UIDocument(doc);
                // The settings path is looked up for this document. An empty path or a file that
                // is not on disk sends control to the message in the else branch.
                string garbeRenXmlFilePath = GarbeRenDefaults.GetGarbeRenXML(doc);

                if (!string.IsNullOrEmpty(garbeRenXmlFilePath) && File.Exists(garbeRenXmlFilePath))
                {
                    // The current selection is used first. The user is asked to pick only when
                    // nothing is selected.
                    List<Autodesk.Revit.DB.Element> selElems = ProjectTools.GetSelectionFromActiveView(uiDoc, default(BuiltInCategory));
                    if (selElems.Count < 1) selElems = UserInput.SelectElems(uiDoc, new SelObjectOptionFilter(), "Select Element(s) to Copy", false);
                    // A null or empty result ends the command as Cancelled before the copy dialog
                    // is shown.
                    if (selElems == null) return Result.Cancelled;
                    if (selElems.Count < 1) return Result.Cancelled;
                    string commandName = "Copy Without Rules";
                    // The X, Y and Z values are read from the shared CopyDialog object after this
                    // call returns. Each value's FromDisplayToInchesDouble result is divided by
                    // 12, turning inches into feet. For example, 120 inches becomes 10 feet.
                    ExtApp.thisApp.ShowCopyDialog(commandData.Application, commandName, selElems.Count);
                    //set input form
                    EditPropertyOpt view = new EditPropertyOpt(doc.ActiveView);
                    //get xyz from form.
                    XYZ transform = new XYZ(ConverterUnit.FromDisplayToInchesDouble(ExtApp.thisApp.CopyDialog.X.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters) / 12.0, ConverterUnit.FromDisplayToInchesDouble(ExtApp.thisApp.CopyDialog.Y.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters) / 12.0, ConverterUnit.FromDisplayToInchesDouble(ExtApp.thisApp.CopyDialog.Z.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters) / 12.0);
                    
                    //reset the transform values if canceled.
                    if (ExtApp.thisApp.CopyDialog.Cancel)
                    {
                        // Zeroing all three values on Cancel makes the zero check below set the
                        // offset to null, so the copy step is skipped.
                        ExtApp.thisApp.CopyDialog.X.UserInputTypeDouble = 0;
                        ExtApp.thisApp.CopyDialog.Y.UserInputTypeDouble = 0;
                        ExtApp.thisApp.CopyDialog.Z.UserInputTypeDouble = 0;                        
                    }
                    //Throw check to ensure no accidental input in form gets it to initiate a copy with 0 coords.
                    if ((ExtApp.thisApp.CopyDialog.X.UserInputTypeDouble == 0 && ExtApp.thisApp.CopyDialog.Y.UserInputTypeDouble == 0 && ExtApp.thisApp.CopyDialog.Z.UserInputTypeDouble == 0)) transform = null;
                    // When the dialog values were not saved, the offset is also null. The
                    // originals are still selected, and the command returns Succeeded without
                    // copying.
                    if (!ExtApp.thisApp.CopyDialog.valuesSaved) transform = null;
                    // Two picked points override the typed offset. The offset is pt2 minus pt1.
                    if (ExtApp.thisApp.CopyDialog.PickPoints)
                    {
                        // The PickPoints branch does not look at Cancel or valuesSaved. Two picks
                        // therefore produce an offset even after the typed values were cleared or
                        // not saved.
                        var pt1 = UserInput.PickPoint(uiDoc, "Select Element(s) to Copy From");
                        var pt2 = UserInput.PickPoint(uiDoc, "Select Element(s) to Copy To");
                        // For example, picks at (2,1,0) and (5,1,0) give an offset of (3,0,0),
                        // which moves the copies three units along X only.
                        transform = new XYZ(pt2.X - pt1.X, pt2.Y - pt1.Y, pt2.Z - pt1.Z);
                    }

                    List<ElementId> cutElements = new List<ElementId>();
                    List<ElementId> copyElements = new List<ElementId>();
                    SchemaDto schemaPropertyOpt = SchemaProvider.PropertyOptionSchema();
                    SchemaDto schemaPropertyRule = SchemaProvider.PropertyOptionConditionSchema();
                    List<PropertyOpt> ruleList = new List<PropertyOpt>();

                    foreach (Autodesk.Revit.DB.Element elem in selElems)
                    {
                        cutElements.Add(elem.Id);    /// Capture all Elements selected to process in Revit route.
                    }
                    // The originals are selected first, and the copies are selected after
                    // CopyElements.
                    uiDoc.Selection.SetElementIds(cutElements);
                    // The refresh makes the new selection visible before the copy dialog's offset
                    // is applied.
                    uiDoc.RefreshActiveView();
                    //initiate a copy of the elements to get them before we remove all the elements.
                    if (transform != null)
                    {
                        ICollection<ElementId> pasteElements;
                        // The copy and the cleanup are committed in separate transactions, so they
                        // show up as two undo steps.
                        using (Autodesk.Revit.DB.Transaction copytransaction = new Autodesk.Revit.DB.Transaction(doc, "Copy without rules"))
                        {
                            copytransaction.Start();
                            {
                                // The copies carry over every schema entity, and the loop below
                                // deletes them.
                                pasteElements = ElementTransformUtils.CopyElements(doc, cutElements, transform);
                                // Selecting the pasted ids inside the transaction is repeated
                                // after commit through uiDoc.
                                commandData.Application.ActiveUIDocument.Selection.SetElementIds(pasteElements);
                            }
                            copytransaction.Commit();
                        }
                        // The copies are selected so that GetSelectionFromActiveView returns them
                        // and not the originals.
                        uiDoc.Selection.SetElementIds(pasteElements);
                        uiDoc.RefreshActiveView();
                        List<Autodesk.Revit.DB.Element> copyElems = new List<Autodesk.Revit.DB.Element>();
                        // When the view lookup returns none of the copies, the user is asked to
                        // pick. That pick is not limited to the new copies, so schema entities are
                        // deleted from whatever elements are picked.
                        copyElems = ProjectTools.GetSelectionFromActiveView(uiDoc, default(BuiltInCategory));
                        // The schema descriptors are fetched once, before the loop, and reused for
                        // every copy.
                        SchemaDto schemaObjectOpt = SchemaProvider.ObjectOptionSchema();
                        SchemaDto schemaPropertyOption = SchemaProvider.PropertyOptionSchema();
                        SchemaDto schemaTextOption = SchemaProvider.TextOptionSchema();
                        SchemaDto schemaTransformOption = SchemaProvider.TransformOptionSchema();
                        SchemaDto schemaScopeBoxOpt = SchemaProvider.ScopeBoxOptionSchema();
                        SchemaDto schemaGlobalParamOpt = SchemaProvider.GlobalParameterOptionSchema();
                        SchemaDto schemaExtOpeningAutoDimOpt = SchemaProvider.ExtOpeningAutoDimSchema();
                        SchemaDto schemaIntAutoDimWallInstanceOverridesOpt = SchemaProvider.IntAutoDimWallInstanceOverridesSchema();


                        if (copyElems.Count < 1) copyElems = UserInput.SelectElems(uiDoc, new SelObjectOptionFilter(), "Select Element(s) to Copy", false);
                        if (copyElems == null) return Result.Cancelled;
                        if (copyElems.Count < 1) return Result.Cancelled;
                        //reset selection. Break cause reselect the cut elements                
                        using (Autodesk.Revit.DB.Transaction transaction = new Autodesk.Revit.DB.Transaction(doc, "Copy Without Rules"))
                        {
                            transaction.Start();
                            {
                                int i = 0;
                                foreach (Autodesk.Revit.DB.Element copyElem in copyElems)
                                {
                                    // Each copy is its own source, because the copies carry over
                                    // every schema entity.
                                    Autodesk.Revit.DB.Element cutElem = copyElem;
                                    // The DAO gives access to the schema entities stored on the
                                    // element. The cut DAO wraps the same element as the copy DAO.
                                    IElementDao copyElementDao = ElementDaoFactory.Create(copyElem);
                                    IElementDao cutElementDao = ElementDaoFactory.Create(cutElem);
                                    // Only schemas present on the copy are deleted. The originals
                                    // keep their data.
                                    if (copyElementDao.GetEntity(schemaObjectOpt).IsValid())
                                        copyElementDao.DeleteEntity(schemaObjectOpt);

                                    if (copyElementDao.GetEntity(schemaPropertyOption).IsValid())                                    
                                        copyElementDao.DeleteEntity(schemaPropertyOption);

                                    if (copyElementDao.GetEntity(schemaTextOption).IsValid())
                                        copyElementDao.DeleteEntity(schemaTextOption);

                                    if (copyElementDao.GetEntity(schemaTransformOption).IsValid())                                   
                                        copyElementDao.DeleteEntity(schemaTransformOption);
                         
                                    if (copyElementDao.GetEntity(schemaScopeBoxOpt).IsValid())
                                    {
                                        // The scope box entity is kept until the naming step has
                                        // read the rule from it. It is deleted again once the name
                                        // is set.
                                        copyElementDao.SetEntity(cutElementDao.GetEntity(schemaScopeBoxOpt));
                                        // The flag is set to true before each attempt. Only an
                                        // ArgumentException for a rule that is a valid name sets
                                        // it back to false and tries the next number. Any other
                                        // exception leaves it true, so the loop ends with the name
                                        // unchanged.
                                        bool testname = false;
                                        int namecount = 0;
                                        // The name is retried as rule plus " (n)" until it is
                                        // unique. The loop stops when there is no rule to read, when
                                        // the rule holds characters Revit refuses, or on any other failure.
                                        while (!testname)
                                        {
                                            // The option is read from the copy on each attempt,
                                            // after its scope box entity has just been set again.
                                            ScopeBoxOpt sb = OptionTools.GetScopeBoxOptionForEdit(doc, copyElem);
                                            if (sb == null || sb.Conditions == null || !sb.Conditions.Any()) break;
                                            try
                                            {
                                                testname = true;
                                                namecount += 1;
                                                // For example, the rule "Level 2" is tried first as
                                                // "Level 2 (1)". If Revit refuses that name because
                                                // it is in use, the next try is "Level 2 (2)".
                                                copyElem.Name = sb.Conditions[0].Rule + " (" + Conversions.ToString(namecount) + ")";
                                            }
                                            catch (Autodesk.Revit.Exceptions.ArgumentException ex) when (NamingUtils.IsValidName(sb.Conditions[0].Rule))
                                            {
                                                // The VB project error state is set and then cleared
                                                // around the log call, so Err does not keep this
                                                // exception.
                                                ProjectData.SetProjectError(ex);
                                                Logger.LogWarning(ex);
                                                testname = false;
                                                ProjectData.ClearProjectError();
                                            }
                                            catch (Exception ex)
                                            {
                                                ProjectData.SetProjectError(ex);
                                                Logger.LogWarning(ex);
                                                ProjectData.ClearProjectError();
                                            }
                                        }
                                       
                                        // The scope box entity is deleted whether or not the name
                                        // was set.
                                        copyElementDao.DeleteEntity(schemaScopeBoxOpt);                                        
                                    }
                                    if (copyElementDao.GetEntity(schemaGlobalParamOpt).IsValid())                                    
                                        copyElementDao.DeleteEntity(schemaGlobalParamOpt);
                                    if (copyElementDao.GetEntity(schemaExtOpeningAutoDimOpt).IsValid())                                    
                                        copyElementDao.DeleteEntity(schemaExtOpeningAutoDimOpt);
                                    if (copyElementDao.GetEntity(schemaIntAutoDimWallInstanceOverridesOpt).IsValid())                                    
                                        copyElementDao.DeleteEntity(schemaIntAutoDimWallInstanceOverridesOpt);

                                    i += 1;
                                }
                            }
                            // Option labels in the active view are removed inside the same
                            // transaction, so undo restores them together with the element data.
                            OptionLabelTools.DeleteAllOptionLabels(doc, doc.ActiveView);
                            transaction.Commit();
                        }

                    }
                }
                else
                {
                    // After this message the command still returns Succeeded, because no error was
                    // thrown.
                    System.Windows.MessageBox.Show("Please use GarbeRen Settings tool to establish garberen.xml file prior to using this tool.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information);
                }

            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                // Exceptions from either transaction also land here. Disposing a transaction that
                // was started but not committed rolls it back, so the document keeps no partial
                // cleanup.
                Logger.HandleAndLogCriticalException($"Unhandled exception in {nameof(CopyWithOutRules)}", ex);
                Result result = Result.Cancelled;
                ProjectData.ClearProjectError();
                return result;
            }

            return Result.Succeeded;

        }
    }
}
