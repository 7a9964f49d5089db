/*
 * Handles the requests raised by two linked-file option dialogs, so that all document reads,
 * writes, transactions and element picks run inside Revit's API context. Execute reads the request
 * field that the dialog set before raising the event and takes one branch per request. Revit-link
 * and CAD-link requests share one pattern: find stored settings by link type, build a condition
 * list on an option for the active view, show a modal EditLinkedFileOpt owned by Revit's main
 * window, then save the complete conditions and redraw labels. SaveOption and RefreshLabels are
 * shared by the branches. Label redraws always replace every option label in the active view.
 */
using Autodesk.Revit.DB;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using GarbeRen.Common;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Interop;
using Microsoft.VisualBasic;
using UIDocument = Autodesk.Revit.UI.UIDocument;
using UIApplication = Autodesk.Revit.UI.UIApplication;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB.Architecture;

namespace GarbeRen.Revit;

/// <summary>
/// Each Execute call acts on whichever request value was last written to the public fields, so
/// callers set request, and the dialog reference where a branch needs it, before raising the
/// external event.
/// </summary>
public class EditLinkedFiledOptHandler : IExternalEventHandler
{
    /// <summary>
    /// Chooses the branch in Execute; a value no branch matches does nothing except clear the edit
    /// form's waiting flag at the end.
    /// </summary>
    public EditLinkedFileOptRequest request;
    /// <summary>
    /// The link list dialog used by the Add, Edit, Delete and Save link requests; those branches
    /// dereference it without a null check.
    /// </summary>
    public LinkedFileOptionDialog vLinkedFileOptionDialog;
    public EditLinkedFileOpt vEditLinkedFileOpt;
    public LinkedFileOptCond cond;

    /// <summary>
    /// Runs on Revit's thread when the external event fires, so modal dialogs, element picks and
    /// transactions are all legal here. Any exception from a branch is caught and logged as
    /// critical, and afterwards the edit form's WaitingForRevit flag is cleared if that form
    /// exists. The three early returns (cancelled picks) skip that final step but clear the flag
    /// themselves first.
    /// </summary>
    public void Execute(UIApplication app)
    {
        Logger.LogInfo($"{this.GetType().Name}.{request}");
        var uidoc = app.ActiveUIDocument;
        var doc = uidoc.Document;
        var uiapp = app.ActiveUIDocument.Application;

        try
        {
            // Redraws labels for the option held by the open edit form, without saving anything.
            if (request == EditLinkedFileOptRequest.RefreshLabels)
            {
                var opt = ExtApp.thisApp.EditLinkedFileOpt.EditOpt;
                RefreshLabels(doc, opt);
            }
            else if (request == EditLinkedFileOptRequest.Save)
            {
                SaveOption(uidoc);
            }
            else if (request == EditLinkedFileOptRequest.Close)
            {
                // Clears the waiting flag before closing so that nothing still treats the form as
                // busy with a Revit call.
                ExtApp.thisApp.EditLinkedFileOpt.WaitingForRevit = false;
                var withBlock = ExtApp.thisApp.EditLinkedFileOpt;
                withBlock.Close();
            }
            else if (request == EditLinkedFileOptRequest.SaveAndClose)
            {
                // Saves before closing; if SaveOption throws, the outer catch logs it and the form
                // stays open.
                SaveOption(uidoc);
                ExtApp.thisApp.EditLinkedFileOpt.WaitingForRevit = false;
                var withBlock = ExtApp.thisApp.EditLinkedFileOpt;
                withBlock.Close();
            }
            else if (request == EditLinkedFileOptRequest.PickAnotherLinkedFileOpt)
            {
                var form = ExtApp.thisApp.EditLinkedFileOpt;
                // Keeps the handler and event pair of the current option, because EditOpt is
                // replaced below and the new option needs them to raise requests back to this
                // handler.
                var handler = form.EditOpt.m_Handler;
                var exEvent = form.EditOpt.m_ExEvent;

                // A dirty form with valid data asks whether to save. Either answer then goes on to
                // the pick. A dirty form with invalid data asks whether to discard, and only
                // answering No stops the pick, leaving the form as it was.
                bool cancel = true;
                if (form.IsDirty)
                {
                    if (form.IsValid)
                    {
                        if (MessageBox.Show("Save changes to Linked File Option?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                            SaveOption(uidoc);
                    }
                    else
                    {
                        if (MessageBox.Show("Discard changes to Linked File Option?", "Discard?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.No)
                            cancel = false;
                    }
                }
                if (cancel)
                {
                    // Hides the form while the user clicks a link in the view, so the form does
                    // not cover the model.
                    form.Visibility = Visibility.Hidden;

                    //pick a new element
                    SelLinkFilter selFilter = new SelLinkFilter();
                    Reference selRef = UserInput.SelectElemRef(uidoc, selFilter, "Select Link in View to Add/Edit Linked File Option");
                    // A null reference means the user cancelled the pick. The form comes back with
                    // its old option and its labels redrawn.
                    if (selRef == null)
                    {
                        if (ExtApp.thisApp.EditLinkedFileOpt != null) ExtApp.thisApp.EditLinkedFileOpt.WaitingForRevit = false;
                        form.Visibility = Visibility.Visible;
                        RefreshLabels(doc, form.EditOpt);
                        return;
                    }

                    try
                    {
                        //Get type from selected element
                        var selItem = doc.GetElement(selRef);

                        List<ElementId> selectedElementIds = new List<ElementId>();

                        // The cast relies on the selection filter having admitted only link
                        // instances. If it throws, the warning handler below logs it, and the form
                        // is still shown again with its previous option.
                        RevitLinkInstance LinkInstance = (RevitLinkInstance)selItem;
                        Document rdoc = LinkInstance.GetLinkDocument();

                        selectedElementIds.Add(selItem.Id);
                        uidoc.Selection.SetElementIds(selectedElementIds);

                        uidoc.RefreshActiveView();

                        // EditOpt and OriginalOpt are each loaded from the document. OriginalOpt
                        // is read through the element that EditOpt resolved, and it is the
                        // baseline that the dirty state is judged against.
                        form.ActiveView = doc.ActiveView;
                        form.EditOpt = OptionTools.GetLinkedFileOption(doc, selItem);
                        form.EditOpt.Elems.Add(selItem);
                        form.OriginalOpt = OptionTools.GetLinkedFileOption(doc, form.EditOpt.Elem);
                        form.OriginalOpt.Elems.Add(selItem);
                        form.OriginalOpt.PrepareForEdit(doc);
                        // Puts the saved handler and event back onto the newly loaded option.
                        // Without them, buttons on the form could no longer reach this handler.
                        form.EditOpt.m_Handler = handler;
                        form.EditOpt.m_ExEvent = exEvent;
                        // Selects the first condition for editing, so the loaded option must hold
                        // at least one condition or this index throws.
                        form.EditOpt.SelCond = form.EditOpt.Conditions[0];
                        form.EditOpt.m_Handler = handler;
                        form.EditOpt.m_ExEvent = exEvent;
                    }
                    catch (Exception ex)
                    {
                        // Logs the failure and carries on, so a bad pick never leaves the form
                        // hidden.
                        Logger.LogWarning(ex);
                    }
                    form.Visibility = Visibility.Visible;
                    RefreshLabels(doc, form.EditOpt);
                }
            }
            else if (request == EditLinkedFileOptRequest.AddRevitLink)
            {
                string xmlFileName = "";

                // Uses the link list dialog, not the edit form. A dirty dialog with invalid data
                // stops the request without a prompt.
                var form = vLinkedFileOptionDialog;
                bool cancel = true;
                if (form.IsDirty)
                {
                    if (!form.IsValid)
                        cancel = false;
                }
                if (cancel)
                {
                    form.Visibility = Visibility.Hidden;

                    //pick a new element
                    SelLinkFilter selFilter = new SelLinkFilter();
                    // A cancelled pick restores the dialog and clears both waiting flags before
                    // returning.
                    Reference selRef = UserInput.SelectElemRef(uidoc, selFilter, "Select Link in View to Add/Edit Linked File Option");
                    if (selRef == null)
                    {
                        if (ExtApp.thisApp.EditLinkedFileOpt != null) ExtApp.thisApp.EditLinkedFileOpt.WaitingForRevit = false;
                        form.WaitingForRevit = false;
                        form.Visibility = Visibility.Visible;
                        return;
                    }

                    //Get type from selected element
                    Element selItem = doc.GetElement(selRef);
                    SchemaDto lfsSchema = SchemaProvider.LinkedFileOptionSchema();
                    SchemaDto lfsCondSchema = SchemaProvider.LinkedFileOptionConditionSchema();

                    // Collects every Revit link type so that the picked instance can be matched to
                    // its type by name.
                    FilteredElementCollector collector = new FilteredElementCollector(doc);
                    collector.OfCategory(BuiltInCategory.OST_RvtLinks).OfClass(typeof(RevitLinkType));
                    IEntityDao dao = null;
                    string linkName2 = selItem.Name;
                    // Instance names carry extra text after " :", so only the part before it is
                    // kept. For example, "Site.rvt : 2 : location" splits into "Site.rvt" and "2 :
                    // location", leaving "Site.rvt" to match a type name.
                    string[] parts = linkName2.Split(new string[] { " :" }, 2, StringSplitOptions.RemoveEmptyEntries);
                    linkName2 = parts[0];
                    var elemId = 0;
                    // Takes the first link type whose name matches and reads its stored entity. If
                    // no type matches, dao stays null and the add path below is taken.
                    foreach (RevitLinkType item in collector)
                    {
                        if (item.Name == linkName2)
                        {
                            var rlm = new LinkedFile(item);
                            var rlDao = ElementDaoFactory.Create(item);
                            dao = rlDao.GetEntity(lfsSchema);
                            elemId = (int)item.Id.Value;
                            break;
                        }
                    }
                    // Copies the matching link's file path to the dialog; if several links share
                    // the name, the last one wins, and with none the dialog keeps its earlier
                    // path.
                    ObservableCollection<RevitLinkModel> RevitLinks = new ObservableCollection<RevitLinkModel>(ProjectTools.GetRevitLinks(doc, null));
                    foreach (var RevitLink in RevitLinks)
                    {
                        if (RevitLink.LinkName == linkName2)
                            form.revitLinkedFilePath = RevitLink.FilePath;
                    }

                    // Stored valid settings on the link type mean the link is already configured,
                    // so its rules are opened for editing. Otherwise a new option is built from
                    // nothing.
                    if (dao != null && dao.IsValid())
                    {
                        EditRevitLink(uidoc, doc, uiapp, elemId);
                        form.Visibility = Visibility.Visible;
                        if (this != null) form.WaitingForRevit = false;
                    }
                    else
                    {

                        //Get type from selected element
                        List<ElementId> selectedElementIds = new List<ElementId>();
                        // The instance and its linked document are read here, but only the
                        // instance's id is used further on, to select it in the view.
                        RevitLinkInstance LinkInstance = (RevitLinkInstance)selItem;
                        Document rdoc = LinkInstance.GetLinkDocument();

                        selectedElementIds.Add(selItem.Id);
                        uidoc.Selection.SetElementIds(selectedElementIds);

                        uidoc.RefreshActiveView();

                        // Points the dialog's option, baseline, selected-element count and
                        // condition at the picked link before the modal editor opens.
                        form.ActiveView = doc.ActiveView;
                        form.EditOpt = OptionTools.GetLinkedFileOption(doc, selItem);
                        form.EditOpt.Elems.Add(selItem);
                        form.OriginalOpt = OptionTools.GetLinkedFileOption(doc, form.EditOpt.Elem);
                        form.OriginalOpt.Elems.Add(selItem);
                        form.SelElemCount = form.EditOpt.Elems.Count;
                        form.SelCond = form.EditOpt.Conditions[0];
                        form.revitLinkedFilePathName = form.revitLinkedFilePath;


                        xmlFileName = "RVT Links";
                        if (this != null) form.WaitingForRevit = false;
                        // Builds an option on the active view, and its conditions collect the
                        // rules the user enters in the modal editor. The true argument is passed
                        // the same way wherever an active-view option is built.
                        LinkedFileOpt new_lfopt = OptionTools.GetLinkedFileOption(doc, doc.ActiveView, true);
                        new_lfopt.Elems.Add(doc.ActiveView);
                        new_lfopt.PrepareForEdit(doc);

                        // The editor receives the link's file path and the list label "RVT Links".
                        EditLinkedFileOpt form2 = new EditLinkedFileOpt(doc.ActiveView, doc, form.revitLinkedFilePath, xmlFileName);
                        form2.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
                        form2.OriginalLinkedFile = null;

                        // Copies the rules, both paths and the link type from the editor's
                        // OriginalOpt2 into tmpLotJobSheetSet as it stood when the editor was
                        // built.
                        LinkedFile LinkedFile = new LinkedFile();
                        LinkedFile.Rules = form2.OriginalOpt2.Rules;
                        LinkedFile.OriginalFilePath = form2.OriginalOpt2.OriginalFilePath;
                        LinkedFile.NewFilePath = form2.OriginalOpt2.NewFilePath;
                        LinkedFile.RevitLinkType = form2.OriginalOpt2.RevitLinkType;

                        form2.tmpLotJobSheetSet = LinkedFile;
                        form2.EditOpt = new_lfopt;
                        form2.OriginalOpt = OptionTools.GetLinkedFileOption(doc, new_lfopt.Elem);
                        form2.OriginalOpt.PrepareForEdit(doc);
                        form2.EditOpt.SelCond = new_lfopt.Conditions[0];

                        form2.IsModalDialog = true;
                        form2.Title = "Linked File Option";
                        form2.IsActiveViewLinkedFileOpt = true;
                        form2.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
                        // Setting the owner to Revit's main window keeps the WPF dialog in front
                        // of Revit and modal to it.
                        var helper = new WindowInteropHelper(form2);
                        helper.Owner = uiapp.MainWindowHandle;
                        // Only a true result (OK) saves. Cancel or closing the window leaves the
                        // stored settings as they were.
                        if (form2.ShowDialog() == true)
                        {
                            var RLFile = new List<LinkedFile>();
                            foreach (var cond in new_lfopt.Conditions)
                            {
                                // Skips conditions whose rule or new path is an empty string, so
                                // half-filled rows in the editor are not stored.
                                if (cond.Rule != "" && cond.NewFilePath != "")
                                {
                                    LinkedFile RLFOpt = new LinkedFile();
                                    RLFOpt.Rules = cond.Rule;
                                    RLFOpt.OriginalFilePath = form2.EditOpt2.OriginalFilePath;
                                    RLFOpt.NewFilePath = cond.NewFilePath;
                                    RLFOpt.RevitLinkType = form2.EditOpt2.RevitLinkModel2.RevitLinkType;
                                    RLFile.Add(RLFOpt);
                                }
                            }

                            // With no complete condition, nothing is saved and the list and labels
                            // are not refreshed.
                            if (RLFile.Count > 0)
                            {
                                SettingTools.SaveRevitLinkedFiles(doc, RLFile);
                                form.RefreshRevitLinkedFiles("");
                                RefreshLabels(doc, form.EditOpt);
                            }
                        }
                        form.Visibility = Visibility.Visible;
                    }
                }
            }
            else if (request == EditLinkedFileOptRequest.EditRevitLink)
            {
                List<LinkedFile> RLFile = SettingTools.GetRevitLinkedFiles(doc);
                string filePath = "";

                var form = vLinkedFileOptionDialog;
                LinkedFile selRevitLinkedFile = new LinkedFile();
                // The grid's selected row decides which link type's stored rules are edited. With
                // no row selected, this is null and the Id access below throws, which the outer
                // catch logs.
                selRevitLinkedFile = (LinkedFile)form.dgRevitLinks2.SelectedItem;
                RLFile = SettingTools.GetRevitLinkedFiles(doc);
                List<LinkedFile> filteredList = new List<LinkedFile>();
                foreach (LinkedFile lf in RLFile)
                    filteredList.Add(lf);

                int count = 0;
                // filteredList is a copy of RLFile, and the loop walks a snapshot in the same
                // order, so RLFile[count] is always the same entry as lf. The loop therefore keeps
                // only entries whose link type id equals the selected row's. For example, with ids
                // [5, 7, 5] and selected id 5, the entries at positions 0 and 2 remain.
                foreach (LinkedFile lf in filteredList.ToList())
                {
                    if (selRevitLinkedFile.RevitLinkType.Id != RLFile[count].RevitLinkType.Id)
                        filteredList.Remove(lf);
                    count++;
                }
                RLFile = filteredList;
                form.revitLinkedFilePath = selRevitLinkedFile.OriginalFilePath;
                // Contains is case-sensitive, so a path ending in ".RVT" leaves the label empty
                // rather than "RVT Links".
                if (form.revitLinkedFilePath.Contains(".rvt") || form.revitLinkedFilePath.Contains(".ifc"))
                    filePath = "RVT Links";

                // Stored rules are appended after whatever conditions this active-view option
                // already had once it is prepared for editing.
                LinkedFileOpt ROpt = OptionTools.GetLinkedFileOption(doc, doc.ActiveView, true);
                ROpt.Elems.Add(doc.ActiveView);
                ROpt.PrepareForEdit(doc);
                foreach (LinkedFile RLF in RLFile)
                {
                    LinkedFileOptCond cond = new LinkedFileOptCond();
                    cond.NewFilePath = RLF.NewFilePath;
                    cond.Rule = RLF.Rules;
                    ROpt.Conditions.Add(cond);
                }
                // Removes the condition at index 0, which is one of the option's own conditions
                // unless it started with none, in which case it is the first stored rule.
                ROpt.Conditions.RemoveAt(0);
                int newCondIndex = 0;
                int condIndex = 0;
                // Finds the position of the condition that matches the selected row on both rule
                // and new path. When several match, the last match wins, and with no match the
                // index stays 0.
                foreach (LinkedFileOptCond cond2 in ROpt.Conditions.ToList())
                {
                    if (cond2.Rule == selRevitLinkedFile.Rules && cond2.NewFilePath == selRevitLinkedFile.NewFilePath)
                        newCondIndex = condIndex;
                    condIndex++;
                }
                // Swaps the matching condition to the front so the editor opens on it. For
                // example, with [A, B, C] and a match at 2, the list becomes [C, B, A].
                if (newCondIndex != 0)
                {
                    LinkedFileOptCond condmove = ROpt.Conditions[0];
                    ROpt.Conditions[0] = ROpt.Conditions[newCondIndex];
                    ROpt.Conditions[newCondIndex] = condmove;
                }

                // Passes the built conditions and the first remaining entry's original path. If no
                // stored entry matches the selected type, RLFile[0] throws here.
                EditLinkedFileOpt form2 = new EditLinkedFileOpt(
                    doc.ActiveView, doc, ROpt.Conditions,
                    RLFile[0].OriginalFilePath, filePath);
                form2.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
                // Reads the grid's selected item again as the editor's baseline for the original
                // link settings.
                form2.OriginalOpt2 = (LinkedFile)form.dgRevitLinks2.SelectedItem;

                LinkedFile origSLType = new LinkedFile();
                origSLType.Rules = form2.OriginalOpt2.Rules;
                origSLType.OriginalFilePath = form2.OriginalOpt2.OriginalFilePath;
                origSLType.RevitLinkType = form2.OriginalOpt2.RevitLinkType;
                var helper = new WindowInteropHelper(form2);
                helper.Owner = uiapp.MainWindowHandle;
                // On OK, every complete condition is saved with the original path and link type
                // from the editor's EditOpt2, not from the selected row.
                if (form2.ShowDialog() == true)
                {
                    var RLFOpts = new List<LinkedFile>();
                    foreach (var cond in ROpt.Conditions)
                    {
                        if (cond.Rule != "" && cond.NewFilePath != "")
                        {
                            LinkedFile RLFOpt = new LinkedFile();
                            RLFOpt.Rules = cond.Rule;
                            RLFOpt.OriginalFilePath = form2.EditOpt2.OriginalFilePath;
                            RLFOpt.NewFilePath = cond.NewFilePath;
                            RLFOpt.RevitLinkType = form2.EditOpt2.RevitLinkModel2.RevitLinkType;
                            RLFOpts.Add(RLFOpt);
                        }
                    }

                    if (RLFOpts.Count > 0)
                    {
                        SettingTools.SaveRevitLinkedFiles(doc, RLFOpts);
                        form.RefreshRevitLinkedFiles("");
                        RefreshLabels(doc, form.EditOpt);
                    }
                }

                form.Visibility = Visibility.Visible;
            }
            else if (request == EditLinkedFileOptRequest.DeleteRevitLink)
            {
                var form = vLinkedFileOptionDialog;
                // Deletes the stored entry first, then removes it from the bound collection so the
                // grid no longer shows it.
                SettingTools.DeleteRevitLinkedFiles(doc, form.SelRevitLinkedFile);
                form.RevitLinkedFiles.Remove(form.SelRevitLinkedFile);
            }
            else if (request == EditLinkedFileOptRequest.SaveRevitLink)
            {
                // The link dialog's Save button saves the document here, in the API context.
                doc.Save();
                // Clears the dialog's waiting flag once the save has returned.
                vLinkedFileOptionDialog.WaitingForRevit = false;
            }
            else if (request == EditLinkedFileOptRequest.AddCADLink)
            {
                string xmlFileName = "";

                // Mirrors the Revit link add path for CAD imports: the same prompts, pick, lookup
                // and modal editor, using CAD link types and the "CAD Links" label.
                var form = vLinkedFileOptionDialog;
                bool cancel = true;
                if (form.IsDirty)
                {
                    if (form.IsValid)
                    {
                        // Answering Yes here goes straight on to the pick without saving anything;
                        // only a No to the discard prompt stops the request.
                        if (MessageBox.Show("Save changes to Linked File Option?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                        {
                        }
                    }
                    else
                    {
                        if (MessageBox.Show("Discard changes to Linked File Option?", "Discard?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.No)
                            cancel = false;
                    }
                }
                if (cancel)
                {
                    form.Visibility = Visibility.Hidden;

                    //pick a new element
                    SelCADLinkFilter selFilter = new SelCADLinkFilter();
                    Reference selRef = UserInput.SelectElemRef(uidoc, selFilter, "Select Link in View to Add/Edit Linked File Option");
                    if (selRef == null)
                    {
                        if (ExtApp.thisApp.EditLinkedFileOpt != null) ExtApp.thisApp.EditLinkedFileOpt.WaitingForRevit = false;
                        form.WaitingForRevit = false;
                        form.Visibility = Visibility.Visible;
                        return;
                    }

                    //Get type from selected element
                    Element selItem = doc.GetElement(selRef);
                    SchemaDto lfsSchema = SchemaProvider.LinkedFileOptionSchema();
                    SchemaDto lfsCondSchema = SchemaProvider.LinkedFileOptionConditionSchema();

                    FilteredElementCollector collector = new FilteredElementCollector(doc);
                    // Collects every CAD link type; the match below compares each type's name with
                    // the picked instance's category name.
                    collector.OfClass(typeof(CADLinkType));
                    IEntityDao dao = null;
                    string dwgName = selItem.Category.Name;
                    var elemId = 0;
                    foreach (CADLinkType item in collector)
                    {
                        // The first matching type wins. If none matches, dao stays null and a new
                        // option is built.
                        if (item.Name == selItem.Category.Name)
                        {
                            var rlm = new CADLinkedFile(item);
                            var rlDao = ElementDaoFactory.Create(item);
                            dao = rlDao.GetEntity(lfsSchema);
                            elemId = (int)item.Id.Value;
                            break;
                        }
                    }
                    // Valid stored settings on the matched CAD type send the request to
                    // EditCADLink with that type's id.
                    if (dao != null && dao.IsValid())
                    {
                        EditCADLink(uidoc, doc, uiapp, elemId);
                        form.Visibility = Visibility.Visible;
                        if (this != null) form.WaitingForRevit = false;
                    }
                    else
                    {

                        //Get type from selected element
                        List<ElementId> selectedElementIds = new List<ElementId>();
                        // The cast relies on the CAD selection filter having admitted only import
                        // instances; the result itself is not used afterwards.
                        ImportInstance LinkInstance = (ImportInstance)selItem;

                        selectedElementIds.Add(selItem.Id);
                        uidoc.Selection.SetElementIds(selectedElementIds);

                        uidoc.RefreshActiveView();

                        form.ActiveView = doc.ActiveView;
                        form.EditOpt = OptionTools.GetLinkedFileOption(doc, selItem);
                        form.EditOpt.Elems.Add(selItem);
                        form.OriginalOpt = OptionTools.GetLinkedFileOption(doc, form.EditOpt.Elem);
                        form.OriginalOpt.Elems.Add(selItem);
                        form.SelElemCount = form.EditOpt.Elems.Count;
                        form.SelCond = form.EditOpt.Conditions[0];
                        form.revitLinkedFilePathName = form.revitLinkedFilePath;

                        // This path lookup runs after revitLinkedFilePathName was copied, so only
                        // revitLinkedFilePath and the editor built below receive the found path.
                        ObservableCollection<CADLinkModel> CADLinks = new ObservableCollection<CADLinkModel>(ProjectTools.GetCADLinks(doc));
                        foreach (var RevitLink in CADLinks)
                        {
                            if (RevitLink.CADLinkType.Name == dwgName)
                                form.revitLinkedFilePath = RevitLink.FilePath;
                        }

                        // Same modal flow as for Revit links, but the saved entries take their
                        // path and type from the editor's EditOpt3 and CADLinkModel2.
                        xmlFileName = "CAD Links";
                        if (this != null) form.WaitingForRevit = false;
                        LinkedFileOpt new_lfopt = OptionTools.GetLinkedFileOption(doc, doc.ActiveView, true);
                        new_lfopt.Elems.Add(doc.ActiveView);
                        new_lfopt.PrepareForEdit(doc);

                        EditLinkedFileOpt form2 = new EditLinkedFileOpt(doc.ActiveView, doc, form.revitLinkedFilePath, xmlFileName);
                        form2.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
                        form2.OriginalLinkedFile = null;

                        CADLinkedFile LinkedFile = new CADLinkedFile();
                        LinkedFile.Rules = form2.OriginalOpt3.Rules;
                        LinkedFile.OriginalFilePath = form2.OriginalOpt3.OriginalFilePath;
                        LinkedFile.NewFilePath = form2.OriginalOpt3.NewFilePath;
                        LinkedFile.CADLinkType = form2.OriginalOpt3.CADLinkType;

                        form2.EditOpt = new_lfopt;
                        form2.OriginalOpt = OptionTools.GetLinkedFileOption(doc, new_lfopt.Elem);
                        form2.OriginalOpt.PrepareForEdit(doc);
                        form2.EditOpt.SelCond = new_lfopt.Conditions[0];

                        form2.IsModalDialog = true;
                        form2.Title = "Linked File Option";
                        form2.IsActiveViewLinkedFileOpt = true;
                        form2.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
                        var helper = new WindowInteropHelper(form2);
                        helper.Owner = uiapp.MainWindowHandle;
                        // On OK, the complete conditions are saved as CAD entries and the CAD list
                        // and labels are refreshed.
                        if (form2.ShowDialog() == true)
                        {
                            var RLFile = new List<CADLinkedFile>();
                            foreach (var cond in new_lfopt.Conditions)
                            {
                                if (cond.Rule != "" && cond.NewFilePath != "")
                                {
                                    CADLinkedFile RLFOpt = new CADLinkedFile();
                                    RLFOpt.Rules = cond.Rule;
                                    RLFOpt.OriginalFilePath = form2.EditOpt3.OriginalFilePath;
                                    RLFOpt.NewFilePath = cond.NewFilePath;
                                    RLFOpt.CADLinkType = form2.EditOpt3.CADLinkModel2.CADLinkType;
                                    RLFile.Add(RLFOpt);
                                }
                            }

                            if (RLFile.Count > 0)
                            {
                                SettingTools.SaveCADLinkedFiles(doc, RLFile);
                                form.RefreshCADLinkedFiles("");
                                RefreshLabels(doc, form.EditOpt);
                            }
                        }
                        form.Visibility = Visibility.Visible;
                    }
                }
            }
            else if (request == EditLinkedFileOptRequest.EditCADLink)
            {
                string xmlFileName = "";

                var form = vLinkedFileOptionDialog;
                CADLinkedFile selRevitLinkedFile = new CADLinkedFile();
                // The selected CAD grid row picks the link type. With no selection, the Id access
                // below throws, and the outer catch logs it.
                selRevitLinkedFile = (CADLinkedFile)form.dgCADLinks2.SelectedItem;
                var CADLType = SettingTools.GetCADLinkedFiles(doc);
                List<CADLinkedFile> filteredList = new List<CADLinkedFile>();
                foreach (CADLinkedFile lf in CADLType)
                    filteredList.Add(lf);

                var count = 0;
                // Same index-aligned filter as for Revit links: only entries whose CAD link type
                // id equals the selected row's are kept.
                foreach (CADLinkedFile lf in filteredList.ToList())
                {
                    if (selRevitLinkedFile.CADLinkType.Id != CADLType[count].CADLinkType.Id)
                        filteredList.Remove(lf);
                    count++;
                }
                CADLType = filteredList;
                form.revitLinkedFilePath = selRevitLinkedFile.OriginalFilePath;
                // Only a path containing ".dwg" in lower case gets the "CAD Links" label; other
                // formats pass an empty label.
                if (form.revitLinkedFilePath.Contains(".dwg"))
                    xmlFileName = "CAD Links";

                LinkedFileOpt ROpt = OptionTools.GetLinkedFileOption(doc, doc.ActiveView, true);
                ROpt.Elems.Add(doc.ActiveView);
                ROpt.PrepareForEdit(doc);
                foreach (var RLF in CADLType)
                {
                    LinkedFileOptCond cond = new LinkedFileOptCond();
                    cond.NewFilePath = RLF.NewFilePath;
                    cond.Rule = RLF.Rules;
                    ROpt.Conditions.Add(cond);
                }
                // Drops the condition at index 0 as in the Revit path. Unlike that path, the
                // selected rule is not moved to the front.
                ROpt.Conditions.RemoveAt(0);
                // Uses the first remaining entry's original path, so an empty filter result throws
                // here.
                EditLinkedFileOpt form2 = new EditLinkedFileOpt(
                    doc.ActiveView, doc, ROpt.Conditions,
                    CADLType[0].OriginalFilePath, xmlFileName);
                form2.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
                form2.OriginalOpt3 = (CADLinkedFile)form.dgCADLinks2.SelectedItem;

                var origSLType = new CADLinkedFile();
                origSLType.Rules = form2.OriginalOpt3.Rules;
                origSLType.OriginalFilePath = form2.OriginalOpt3.OriginalFilePath;
                origSLType.CADLinkType = form2.OriginalOpt3.CADLinkType;
                var helper = new WindowInteropHelper(form2);
                helper.Owner = uiapp.MainWindowHandle;
                // On OK, complete conditions are saved with the path and type from the editor's
                // EditOpt3.
                if (form2.ShowDialog() == true)
                {
                    var RLFOpts = new List<CADLinkedFile>();
                    foreach (var cond in ROpt.Conditions)
                    {
                        if (cond.Rule != "" && cond.NewFilePath != "")
                        {
                            var RLFOpt = new CADLinkedFile();
                            RLFOpt.Rules = cond.Rule;
                            RLFOpt.OriginalFilePath = form2.EditOpt3.OriginalFilePath;
                            RLFOpt.NewFilePath = cond.NewFilePath;
                            RLFOpt.CADLinkType = form2.EditOpt3.CADLinkModel2.CADLinkType;
                            RLFOpts.Add(RLFOpt);
                        }
                    }

                    if (RLFOpts.Count > 0)
                    {
                        SettingTools.SaveCADLinkedFiles(doc, RLFOpts);
                        form.RefreshCADLinkedFiles("");
                        RefreshLabels(doc, form.EditOpt);
                    }
                }

                form.Visibility = Visibility.Visible;
            }
            else if (request == EditLinkedFileOptRequest.DeleteCADLink)
            {
                var form = vLinkedFileOptionDialog;
                // Removes the stored CAD entry, then the same item from the bound collection so
                // the grid updates.
                SettingTools.DeleteCADLinkedFiles(doc, form.SelCADLinkedFile);
                form.CADLinkedFiles.Remove(form.SelCADLinkedFile);
            }
        }
        catch (Exception ex)
        {
            // Logs any failure from a branch as critical and swallows it, so the external event
            // handler never throws back into Revit.
            Logger.LogCritical($"Error in {this.GetType().Name}.Execute", ex);
        }

        // Clears the edit form's waiting flag after every branch that did not return early.
        if (ExtApp.thisApp.EditLinkedFileOpt != null) ExtApp.thisApp.EditLinkedFileOpt.WaitingForRevit = false;
    }

    /// <summary>
    /// Opens the modal editor on the stored rules of the Revit link type whose id is selItemElemId.
    /// The id arrives from the add path, so the grid selection does not choose which entries are
    /// loaded. On OK, all complete conditions are saved using the first matching entry's path and
    /// link type, and the dialog list and labels are refreshed.
    /// </summary>
    private void EditRevitLink(Autodesk.Revit.UI.UIDocument uidoc, Autodesk.Revit.DB.Document doc, Autodesk.Revit.UI.UIApplication uiapp, long selItemElemId)
    {
        Logger.LogDebug($"{this.GetType().Name}.{"EditRevitLink"}", null);
        List<LinkedFile> RLFile;
        string filePath = "";

        var form = vLinkedFileOptionDialog;
        LinkedFile selRevitLinkedFile = new LinkedFile();
        RLFile = SettingTools.GetRevitLinkedFiles(doc);
        List<LinkedFile> filteredList = new List<LinkedFile>();
        foreach (LinkedFile lf in RLFile)
            filteredList.Add(lf);

        int count = 0;
        foreach (LinkedFile lf in filteredList.ToList())
        {
            // Keeps only entries for the given link type id; the index lookup works because
            // filteredList and RLFile start in the same order.
            if (selItemElemId != RLFile[count].RevitLinkType.Id.Value)
                filteredList.Remove(lf);
            count++;
        }
        RLFile = filteredList;
        // The caller found valid stored settings for this type. If none of the stored entries
        // carries its id, this index throws, and Execute's catch logs it.
        selRevitLinkedFile = RLFile[0];
        form.revitLinkedFilePath = selRevitLinkedFile.OriginalFilePath;
        if (form.revitLinkedFilePath.Contains(".rvt") || form.revitLinkedFilePath.Contains(".ifc"))
            filePath = "RVT Links";

        LinkedFileOpt ROpt = OptionTools.GetLinkedFileOption(doc, doc.ActiveView, true);
        ROpt.Elems.Add(doc.ActiveView);
        ROpt.PrepareForEdit(doc);
        foreach (LinkedFile rlf in RLFile)
        {
            var cond = new LinkedFileOptCond();
            cond.NewFilePath = rlf.NewFilePath;
            cond.Rule = rlf.Rules;
            ROpt.Conditions.Add(cond);
        }
        // Removes the condition at index 0, so the stored rules, which were appended after any
        // existing conditions, are what the editor mainly shows.
        ROpt.Conditions.RemoveAt(0);
        EditLinkedFileOpt form2 = new EditLinkedFileOpt(
            doc.ActiveView, doc, ROpt.Conditions,
            RLFile[0].OriginalFilePath, filePath);
        form2.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
        form2.OriginalOpt2 = (LinkedFile)form.dgRevitLinks2.SelectedItem;

        var helper = new WindowInteropHelper(form2);
        helper.Owner = uiapp.MainWindowHandle;
        // Only OK saves; saving replaces the link's entries with the complete conditions left in
        // ROpt.
        if (form2.ShowDialog() == true)
        {
            var RLFOpts = new List<LinkedFile>();
            foreach (var cond in ROpt.Conditions)
            {
                if (cond.Rule != "" && cond.NewFilePath != "")
                {
                    LinkedFile RLFOpt = new LinkedFile();
                    RLFOpt.Rules = cond.Rule;
                    // Path and type come from the first matching stored entry, so each saved
                    // condition stays tied to the same link type it was loaded from.
                    RLFOpt.OriginalFilePath = selRevitLinkedFile.OriginalFilePath;
                    RLFOpt.NewFilePath = cond.NewFilePath;
                    RLFOpt.RevitLinkType = selRevitLinkedFile.RevitLinkType;
                    RLFOpts.Add(RLFOpt);
                }
            }

            if (RLFOpts.Count > 0)
            {
                SettingTools.SaveRevitLinkedFiles(doc, RLFOpts);
                form.RefreshRevitLinkedFiles("");
                RefreshLabels(doc, form.EditOpt);
            }
        }
    }

    /// <summary>
    /// CAD counterpart of EditRevitLink: it loads the stored entries for the CAD type with the
    /// given id, edits them in the modal editor and saves the complete conditions. Labels are then
    /// drawn for the active-view option built here rather than for the dialog's option.
    /// </summary>
    private void EditCADLink(Autodesk.Revit.UI.UIDocument uidoc, Autodesk.Revit.DB.Document doc, Autodesk.Revit.UI.UIApplication uiapp, long selItemElemId)
    {
        Logger.LogDebug($"{this.GetType().Name}.{"EditCADLink"}", null);
        List<CADLinkedFile> CADFile;
        string filePath = "";

        var form = vLinkedFileOptionDialog;
        CADLinkedFile selRevitLinkedFile = new CADLinkedFile();
        CADFile = SettingTools.GetCADLinkedFiles(doc);
        List<CADLinkedFile> filteredList = new List<CADLinkedFile>();
        foreach (CADLinkedFile lf in CADFile)
            filteredList.Add(lf);

        int count = 0;
        foreach (CADLinkedFile lf in filteredList.ToList())
        {
            if (selItemElemId != CADFile[count].CADLinkType.Id.Value)
                filteredList.Remove(lf);
            count++;
        }
        CADFile = filteredList;
        // Throws if no stored CAD entry has the given type id; Execute's catch logs it.
        selRevitLinkedFile = CADFile[0];
        form.revitLinkedFilePath = selRevitLinkedFile.OriginalFilePath;
        if (form.revitLinkedFilePath.Contains(".dwg"))
            filePath = "CAD Links";

        LinkedFileOpt CADOpt = OptionTools.GetLinkedFileOption(doc, doc.ActiveView, true);
        CADOpt.Elems.Add(doc.ActiveView);
        CADOpt.PrepareForEdit(doc);
        foreach (CADLinkedFile CADF in CADFile)
        {
            var cond = new LinkedFileOptCond();
            cond.NewFilePath = CADF.NewFilePath;
            cond.Rule = CADF.Rules;
            CADOpt.Conditions.Add(cond);
        }
        // Removes the condition at index 0 before the editor opens, as in the Revit link path.
        CADOpt.Conditions.RemoveAt(0);
        EditLinkedFileOpt form2 = new EditLinkedFileOpt(
            doc.ActiveView, doc, CADOpt.Conditions,
            CADFile[0].OriginalFilePath, filePath);
        form2.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
        form2.OriginalOpt3 = (CADLinkedFile)form.dgCADLinks2.SelectedItem;

        var helper = new WindowInteropHelper(form2);
        helper.Owner = uiapp.MainWindowHandle;
        if (form2.ShowDialog() == true)
        {
            var RLFOpts = new List<CADLinkedFile>();
            foreach (var cond in CADOpt.Conditions)
            {
                if (cond.Rule != "" && cond.NewFilePath != "")
                {
                    CADLinkedFile RLFOpt = new CADLinkedFile();
                    RLFOpt.CADLinkType = selRevitLinkedFile.CADLinkType;
                    RLFOpt.Rules = cond.Rule;
                    RLFOpt.OriginalFilePath = selRevitLinkedFile.OriginalFilePath;
                    RLFOpt.NewFilePath = cond.NewFilePath;
                    RLFOpts.Add(RLFOpt);
                }
            }

            if (RLFOpts.Count > 0)
            {
                SettingTools.SaveCADLinkedFiles(doc, RLFOpts);
                form.RefreshCADLinkedFiles("");
                // Redraws labels from CADOpt, the active-view option whose conditions the editor
                // just changed.
                RefreshLabels(doc, CADOpt);
            }
        }
    }

    /// <summary>
    /// Writes the edit form's option to the document, reloads the form's baseline from the saved
    /// state so it compares equal afterwards, reselects the option's elements in the view, and
    /// redraws labels. All of this runs inside one transaction group.
    /// </summary>
    private void SaveOption(UIDocument uidoc)
    {
        Logger.LogDebug($"{this.GetType().Name}.{"SaveOption"}", null);

        var doc = uidoc.Document;
        var opt = ExtApp.thisApp.EditLinkedFileOpt.EditOpt;
        // The group merges the save's transactions and the label refresh into one undo step when
        // it is assimilated.
        using (var tg = new TransactionGroup(doc, "Save Linked File Option"))
        {
            tg.Start();
            OptionTools.SaveLinkedFileOptions(doc, opt);
            // Reloading the baseline after the save makes the form compare equal to stored data,
            // so the form no longer reports unsaved changes.
            ExtApp.thisApp.EditLinkedFileOpt.OriginalOpt = OptionTools.GetLinkedFileOption(doc, opt.Elem);
            var selectedElementIds = new List<ElementId>();
            foreach (Element ele in opt.Elems)
            {
                // Skips elements that were deleted or became invalid, because passing their ids to
                // the selection could fail.
                if (ele.IsValidObject) selectedElementIds.Add(ele.Id);
            }
            uidoc.Selection.SetElementIds(selectedElementIds);
            RefreshLabels(doc, opt);
            // Assimilate commits the group as a single undo item. If anything throws first,
            // disposing the unfinished group rolls it back.
            tg.Assimilate();
        }
    }
    /// <summary>
    /// Deletes every "LinkedFileOptionLabel" label in the active view, then adds labels for the one
    /// option given, inside a single transaction. It must run where no other transaction is open on
    /// the document, since starting a Transaction inside another one fails in the Revit API.
    /// </summary>
    private void RefreshLabels(Document doc, LinkedFileOpt EditOpt)
    {
        Logger.LogDebug($"{this.GetType().Name}.{"RefreshLabels"}", null);
        var EditOpts = new List<LinkedFileOpt>();
        EditOpts.Add(EditOpt);

        using (var tx = new Transaction(doc, "Refresh Linked File Option Labels"))
        {
            tx.Start();
            // Labels are deleted for the whole active view before adding, so labels of any other
            // option in this view disappear until they are redrawn.
            OptionLabelTools.DeleteOptionLabels(doc, "LinkedFileOptionLabel", doc.ActiveView, null);
            OptionLabelTools.AddLinkedFileOptionLabels(doc, EditOpts);
            tx.Commit();
        }
    }
    public string GetName()
    {
        return null;
    }
}
