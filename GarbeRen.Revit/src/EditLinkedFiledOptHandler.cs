/*
 * Runs, inside Revit's API context, the requests raised from the linked-file option windows:
 * refreshing option labels, saving or closing the option editor, picking another link to edit, and
 * adding, editing, deleting or saving Revit and CAD link rules. Execute reads the request field
 * and dispatches on it. The option editor is reached through ExtApp.thisApp.EditLinkedFileOpt, and
 * the link dialog comes from vLinkedFileOptionDialog. The add and edit paths share one shape: read
 * the stored rules, build a LinkedFileOpt for the active view with one condition per rule, and
 * show an EditLinkedFileOpt window modally. On OK they write back each condition that has both a
 * rule and a new path, then refresh the dialog's list and the labels. Every path out of Execute,
 * including the early returns after a cancelled pick, clears the editor window's WaitingForRevit
 * flag when that window exists.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using GarbeRen.DataIsolation.Dao;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using Microsoft.Web.WebView2.Wpf;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq.Expressions;
using System.Text;
using System.Windows;
using System.Windows.Interop;
namespace GarbeRen.Revit
{

	/// <summary>
	/// Execute reads this object's fields when Revit calls it through the external event, at which
	/// point the Revit API may be used and modal WPF windows may be shown over Revit.
	/// </summary>
	public class EditLinkedFiledOptHandler: IExternalEventHandler
	{

		/// <summary>
		/// Selects the branch that Execute runs; a value matching none of the branches goes
		/// straight to the final WaitingForRevit reset.
		/// </summary>
		public EditLinkedFileOptRequest request;
		/// <summary>
		/// Link dialog used by the Revit and CAD link branches and by EditRevitLink and
		/// EditCADLink; those paths use it without a null check, so a null here throws into
		/// Execute's outer catch.
		/// </summary>
		public LinkedFileOptionDialog vLinkedFileOptionDialog;
		public EditLinkedFileOpt vEditLinkedFileOpt;
		public LinkedFileOptCond cond;
		public EditLinkedFiledOptHandler()
		{
		}

		/// <summary>
		/// Runs one request. All branches sit in one try: an exception is logged as critical and
		/// the flag reset after the catch still runs, while the early returns after a cancelled
		/// pick skip that reset and clear the flags themselves.
		/// </summary>
		public void Execute(UIApplication app)
		{
            Logger.LogInfo(string.Format("{0}.{1}", nameof(EditLinkedFiledOptHandler), request));
            var uidoc = app.ActiveUIDocument;
			var doc = uidoc.Document;
			// Used only to parent the modal editor windows to Revit's main window.
			var uiapp = app.ActiveUIDocument.Application;


			try
			{
				// Redraws the labels for whatever option the editor window currently holds,
				// without saving it.
				if (request == EditLinkedFileOptRequest.RefreshLabels)
				{
					LinkedFileOpt opt;
					opt = ExtApp.thisApp.EditLinkedFileOpt.EditOpt;
					RefreshLabels(doc, opt);
				}
				else if (request == EditLinkedFileOptRequest.Save)
				{
					// Writes the editor window's option and leaves the window open.
					SaveOption(uidoc);

				}
				else if (request == EditLinkedFileOptRequest.Close)
				{
					// The flag is cleared before Close so the window is no longer marked as
					// waiting when it goes away.
					ExtApp.thisApp.EditLinkedFileOpt.WaitingForRevit = false;
					ExtApp.thisApp.EditLinkedFileOpt.Close();
				}
				else if (request == EditLinkedFileOptRequest.SaveAndClose)
				{
					// Saving comes first, so a failure in SaveOption jumps to the outer catch and
					// the window stays open.
					SaveOption(uidoc);
					ExtApp.thisApp.EditLinkedFileOpt.WaitingForRevit = false;
					ExtApp.thisApp.EditLinkedFileOpt.Close();

				}

				else if (request == EditLinkedFileOptRequest.PickAnotherLinkedFileOpt)
				{
					// Switches the editor window over to another Revit link that the user picks in
					// the view.
					EditLinkedFileOpt winLinkedFileOpt;
					winLinkedFileOpt = ExtApp.thisApp.EditLinkedFileOpt;
					// The handler and event are taken from the current option now, because EditOpt
					// is replaced below and the new object has them assigned back.
					var handler = winLinkedFileOpt.EditOpt.m_Handler;
					var exEvent = winLinkedFileOpt.EditOpt.m_ExEvent;

					bool Continue = true;
					// A dirty but valid option offers a save, and a dirty invalid one offers a
					// discard where No cancels the pick; a clean option goes straight to picking.
					if (winLinkedFileOpt.IsDirty)
					{
						if (winLinkedFileOpt.IsValid)
						{
							if (MessageBox.Show("Save changes to Linked File Option?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
								SaveOption(uidoc);

						}
						else
						{
							if (MessageBox.Show("Discard changes to Linked File Option?", "Discard?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.No)
								Continue = false;

						}
					}
					if (Continue)
					{
						// Hidden so the user can pick in the view; every exit below makes it
						// visible again.
						winLinkedFileOpt.Visibility = Visibility.Hidden;
						ISelectionFilter selFilter = new SelLinkFilter();

						Reference selRef = UserInput.SelectElemRef(uidoc, selFilter, "Select Link in View to Add/Edit Linked File Option");
						// Null means the pick was cancelled: the window comes back with its
						// previous option and the labels are redrawn for it.
						if (selRef == null)
						{
							if (ExtApp.thisApp.EditLinkedFileOpt != null)
								ExtApp.thisApp.EditLinkedFileOpt.WaitingForRevit = false;

							winLinkedFileOpt.Visibility = Visibility.Visible;
							RefreshLabels(doc, winLinkedFileOpt.EditOpt);
							return;
						}
						// Errors while loading the picked link are only logged as warnings, so the
						// window is still shown and its labels refreshed afterwards.
						try
						{
							Element selItem = doc.GetElement(selRef);
							List<ElementId> elements = new List<ElementId>();
							StringBuilder content = new StringBuilder();
							// The cast throws for anything that isn't a RevitLinkInstance, and the
							// catch below logs it.
							var instance = (RevitLinkInstance)selItem;
							var linkedDoc = instance.GetLinkDocument();
							elements.Add(selItem.Id);

							// Selecting the picked instance highlights it in the view while it is
							// being edited.
							uidoc.Selection.SetElementIds(elements);
							uidoc.RefreshActiveView();

							winLinkedFileOpt.ActiveView = doc.ActiveView;

							// EditOpt and OriginalOpt are each filled by their own
							// GetLinkedFileOption call, the second keyed on EditOpt.Elem, and both
							// get the picked element added.
							winLinkedFileOpt.EditOpt = OptionTools.GetLinkedFileOption(doc, selItem, false);
							winLinkedFileOpt.EditOpt.Elems.Add(selItem);

							winLinkedFileOpt.OriginalOpt = OptionTools.GetLinkedFileOption(doc, winLinkedFileOpt.EditOpt.Elem, false);
							winLinkedFileOpt.OriginalOpt.Elems.Add(selItem);

							winLinkedFileOpt.OriginalOpt.PrepareForEdit(doc);

							winLinkedFileOpt.EditOpt.m_Handler = handler;
							winLinkedFileOpt.EditOpt.m_ExEvent = exEvent;
							// Conditions[0] requires the loaded option to hold at least one
							// condition; with none the index throws and the inner catch logs it.
							winLinkedFileOpt.EditOpt.SelCond = winLinkedFileOpt.EditOpt.Conditions[0];

							winLinkedFileOpt.EditOpt.m_Handler = handler;
							winLinkedFileOpt.EditOpt.m_ExEvent = exEvent;

						}
						catch (Exception ex)
						{
							Logger.LogWarning(ex);
						}
						winLinkedFileOpt.Visibility = Visibility.Visible;

						RefreshLabels(doc, winLinkedFileOpt.EditOpt);
					}
				}
				else if (request == EditLinkedFileOptRequest.AddRevitLink)
				{
					// Picks a Revit link in the view and either opens the stored rules for its
					// type or starts a new rule set for it.
					string category = "";
					LinkedFileOptionDialog win_LinkedFileOptionDialog = vLinkedFileOptionDialog;
					bool Continue = true;
					// Unlike the other pick branches, no message is shown here: a dirty valid
					// dialog proceeds, and a dirty invalid one stops silently.
					if (win_LinkedFileOptionDialog.IsDirty)
					{
						if (win_LinkedFileOptionDialog.IsValid)
						{

						}
						else
						{
							Continue = false;
						}
					}
					if (Continue)
					{
						win_LinkedFileOptionDialog.Visibility = Visibility.Hidden;
						ISelectionFilter selFilter = new SelLinkFilter();

						Reference selRef = UserInput.SelectElemRef(uidoc, selFilter, "Select Link in View to Add/Edit Linked File Option");
						// On cancel both the editor's and the dialog's WaitingForRevit flags are
						// cleared and the dialog is shown again, because the return skips the
						// reset at the end of Execute.
						if (selRef == null)
						{
							if (ExtApp.thisApp.EditLinkedFileOpt != null)
								ExtApp.thisApp.EditLinkedFileOpt.WaitingForRevit = false;

							win_LinkedFileOptionDialog.WaitingForRevit = false;
							win_LinkedFileOptionDialog.Visibility = Visibility.Visible;
							return;
						}
						Element selItem = doc.GetElement(selRef);

						var linkedLotJobSheetSet = SchemaProvider.LinkedFileOptionSchema();
						var linkedLotJobSheetCondsSet = SchemaProvider.LinkedFileOptionConditionSchema();

						// Stored rule entities are read from the link type's DAO, so link types
						// are searched rather than instances.
						var fec = new FilteredElementCollector(doc);
						fec.OfCategory(BuiltInCategory.OST_RvtLinks).OfClass(typeof(RevitLinkType));
						IEntityDao linkedLotJobSheetSetDao = null;
						string selectedRevitLink = selItem.Name;
						string[] separators = new string[] { " :" };
						// Only the text before the first " :" is kept: a name like "Site.rvt : 2 :
						// Pos" gives "Site.rvt", which is then compared with the type names. An
						// empty name leaves no parts, and the index throws into the outer catch.
						string[] nameParts = selectedRevitLink.Split(separators, 2, StringSplitOptions.RemoveEmptyEntries);
						selectedRevitLink = nameParts[0];
						long selItemElemId = 0;
						// The first type whose name matches wins. Without one, the dao stays null,
						// selItemElemId stays 0 and the add path below is taken.
						foreach (RevitLinkType revitLink in fec)
						{
							if (revitLink.Name == selectedRevitLink)
							{
								var linkedFile = new LinkedFile(revitLink);
								var linkedFileDao = ElementDaoFactory.Create(revitLink);
								linkedLotJobSheetSetDao = linkedFileDao.GetEntity(linkedLotJobSheetSet);
								selItemElemId = revitLink.Id.Value;
								break;
							}
						}

						// Looks up the link's file path among the project's links. There is no
						// break, so the last model with a matching name wins; with no match the
						// dialog keeps its previous path.
						var revitLinks = new ObservableCollection<RevitLinkModel>(ProjectTools.GetRevitLinks(doc, null));
						foreach (var item in revitLinks)
						{
							if (item.LinkName == selectedRevitLink)
								win_LinkedFileOptionDialog.revitLinkedFilePath = item.FilePath;
						}

						// A type that already carries a valid option entity goes to the edit path;
						// a null dao or an invalid entity goes to the add path.
						if (linkedLotJobSheetSetDao != null && linkedLotJobSheetSetDao.IsValid())
						{
							// EditRevitLink shows its own modal editor and only returns once that
							// editor closes.
							EditRevitLink(uidoc, doc, uiapp, selItemElemId);

							win_LinkedFileOptionDialog.Visibility = Visibility.Visible;
							if (this != null)
								win_LinkedFileOptionDialog.WaitingForRevit = false;
						}
						else
						{// Add new

							// Highlights the picked instance and loads the dialog's EditOpt and
							// OriginalOpt from it, the same way the PickAnotherLinkedFileOpt
							// branch does.
							List<ElementId> elements = new List<ElementId>();
							var instance = (RevitLinkInstance)selItem;
							var linkedDoc = instance.GetLinkDocument();
							elements.Add(selItem.Id);

							uidoc.Selection.SetElementIds(elements);
							uidoc.RefreshActiveView();

							win_LinkedFileOptionDialog.ActiveView = doc.ActiveView;
							win_LinkedFileOptionDialog.EditOpt = OptionTools.GetLinkedFileOption(doc, selItem, false);
							win_LinkedFileOptionDialog.EditOpt.Elems.Add(selItem);

							win_LinkedFileOptionDialog.OriginalOpt = OptionTools.GetLinkedFileOption(doc, win_LinkedFileOptionDialog.EditOpt.Elem, false);
							win_LinkedFileOptionDialog.OriginalOpt.Elems.Add(selItem);
							win_LinkedFileOptionDialog.SelElemCount = win_LinkedFileOptionDialog.EditOpt.Elems.Count;

							win_LinkedFileOptionDialog.SelCond = win_LinkedFileOptionDialog.EditOpt.Conditions[0];
							// The path name is copied from the path set by the link-model lookup
							// above.
							win_LinkedFileOptionDialog.revitLinkedFilePathName = win_LinkedFileOptionDialog.revitLinkedFilePath;
							category = "RVT Links";


							if (this != null)
								win_LinkedFileOptionDialog.WaitingForRevit = false;

							// A second option, read for the active view, is the one the editor
							// window edits and whose conditions are read back after OK.
							LinkedFileOpt linkedFileOpt = OptionTools.GetLinkedFileOption(doc, doc.ActiveView, true);
							linkedFileOpt.Elems.Add(doc.ActiveView);
							linkedFileOpt.PrepareForEdit(doc);

							// The editor is built with the looked-up file path and "RVT Links" as
							// its category.
							var win_EditLinkedFileOpt = new EditLinkedFileOpt(doc.ActiveView, doc, win_LinkedFileOptionDialog.revitLinkedFilePath, category);
							win_EditLinkedFileOpt.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
							win_EditLinkedFileOpt.OriginalLinkedFile = null;
							// Copies the fields of the window's OriginalOpt2 into a new LinkedFile
							// kept as tmpLotJobSheetSet; a null OriginalOpt2 after construction
							// throws into the outer catch.
							var OriginalLinkedFile = new LinkedFile();
							OriginalLinkedFile.Rules = win_EditLinkedFileOpt.OriginalOpt2.Rules;
							OriginalLinkedFile.OriginalFilePath = win_EditLinkedFileOpt.OriginalOpt2.OriginalFilePath;
							OriginalLinkedFile.NewFilePath = win_EditLinkedFileOpt.OriginalOpt2.NewFilePath;
							OriginalLinkedFile.RevitLinkType = win_EditLinkedFileOpt.OriginalOpt2.RevitLinkType;
							win_EditLinkedFileOpt.tmpLotJobSheetSet = OriginalLinkedFile;

							win_EditLinkedFileOpt.EditOpt = linkedFileOpt;

							win_EditLinkedFileOpt.OriginalOpt = OptionTools.GetLinkedFileOption(doc, linkedFileOpt.Elem, false);

							win_EditLinkedFileOpt.OriginalOpt.PrepareForEdit(doc);

							// Conditions[0] assumes the active-view option holds at least one
							// condition.
							win_EditLinkedFileOpt.EditOpt.SelCond = linkedFileOpt.Conditions[0];

							win_EditLinkedFileOpt.IsModalDialog = true;

							win_EditLinkedFileOpt.Title = "Linked File Option";
							win_EditLinkedFileOpt.IsActiveViewLinkedFileOpt = true;
							win_EditLinkedFileOpt.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);

							// Parents the WPF window to Revit's main window so the modal dialog
							// stays over Revit.
							var winInteropHelper = new WindowInteropHelper(win_EditLinkedFileOpt);
							winInteropHelper.Owner = uiapp.MainWindowHandle;
							// ShowDialog blocks until the window closes. GetValueOrDefault treats
							// a null result like Cancel, and nothing is saved then.
							bool? retVal = win_EditLinkedFileOpt.ShowDialog();
							if (retVal.GetValueOrDefault())
							{
								var theseRevitLinkedFiles = new List<LinkedFile>();
								// Only conditions whose Rule and NewFilePath both differ from ""
								// become stored entries: (R1,P1), (R2,"") and ("",P3) save just R1
								// to P1. A null Rule or path is not equal to "" and passes. The
								// original path and link type come from the window's EditOpt2.
								foreach (LinkedFileOptCond cond in linkedFileOpt.Conditions)
								{
									if (cond.Rule != "")
									{
										if (cond.NewFilePath != "")
										{
											var newRevitLinkedFile = new LinkedFile();
											newRevitLinkedFile.Rules = cond.Rule;
											newRevitLinkedFile.OriginalFilePath = win_EditLinkedFileOpt.EditOpt2.OriginalFilePath;
											newRevitLinkedFile.NewFilePath = cond.NewFilePath;
											newRevitLinkedFile.RevitLinkType = win_EditLinkedFileOpt.EditOpt2.RevitLinkModel2.RevitLinkType;
											theseRevitLinkedFiles.Add(newRevitLinkedFile);
										}
									}
								}
								// With no qualifying conditions nothing is written, and the
								// dialog's list and labels are left as they were.
								if (theseRevitLinkedFiles.Count > 0)
								{
									SettingTools.SaveRevitLinkedFiles(doc, theseRevitLinkedFiles);
									win_LinkedFileOptionDialog.RefreshRevitLinkedFiles("");
									RefreshLabels(doc, win_LinkedFileOptionDialog.EditOpt);
								}
							}
							// The dialog reappears whether or not the editor was confirmed.
							win_LinkedFileOptionDialog.Visibility = Visibility.Visible;
						}
					}
				}
				else if (request == EditLinkedFileOptRequest.EditRevitLink)
				{
					// Opens the editor on all stored rules that share the link type of the row
					// selected in the dialog's grid.
					var revitLinkedFiles = SettingTools.GetRevitLinkedFiles(doc);
					string category = "";
					var win_LinkedFileOptionDialog = vLinkedFileOptionDialog;
					var selItem2 = new LinkedFile();
					// A null grid row passes the cast and then throws at its first member access
					// below, landing in the outer catch.
					selItem2 = (LinkedFile)win_LinkedFileOptionDialog.dgRevitLinks2.SelectedItem;
					revitLinkedFiles = SettingTools.GetRevitLinkedFiles(doc);
					var newRevitLinkedFiles = new List<LinkedFile>();
					foreach (var revitLinkedFile in revitLinkedFiles)
						newRevitLinkedFiles.Add(revitLinkedFile);
					int i = 0;
					// Iterates a snapshot so entries can be removed from newRevitLinkedFiles,
					// while i walks revitLinkedFiles in step; this holds because both lists start
					// in the same order. Stored [A1, B1, A2] with a selected row of type A leaves
					// [A1, A2].
					foreach (var revitLinkedFile in EnumerableExtensions.ToList(newRevitLinkedFiles))
					{
						if (selItem2.RevitLinkType.Id != revitLinkedFiles[i].RevitLinkType.Id)
							newRevitLinkedFiles.Remove(revitLinkedFile);
						i += 1;
					}

					revitLinkedFiles = newRevitLinkedFiles;

					win_LinkedFileOptionDialog.revitLinkedFilePath = selItem2.OriginalFilePath;
					// Contains is case-sensitive, so a path ending in ".RVT" leaves the category
					// empty.
					if (win_LinkedFileOptionDialog.revitLinkedFilePath.Contains(".rvt") || win_LinkedFileOptionDialog.revitLinkedFilePath.Contains(".ifc"))
						category = "RVT Links";

					LinkedFileOpt linkedFileOpt = OptionTools.GetLinkedFileOption(doc, doc.ActiveView, true);
					linkedFileOpt.Elems.Add(doc.ActiveView);
					linkedFileOpt.PrepareForEdit(doc);
					foreach (var revitLinkedFile in revitLinkedFiles)
					{
						var cond = new LinkedFileOptCond
						{
							NewFilePath = revitLinkedFile.NewFilePath,
							Rule = revitLinkedFile.Rules
						};
						linkedFileOpt.Conditions.Add(cond);
					}
					// Drops whatever sat at index 0 before the loop appended. With one loaded
					// condition D and stored [A1, A2], the list [D, A1, A2] becomes [A1, A2]. If
					// the option loaded with no conditions, the first stored rule is dropped
					// instead, and with neither, RemoveAt throws.
					linkedFileOpt.Conditions.RemoveAt(0);

					int j = 0;
					var originalOpt_index = 0;
					// Finds the condition that equals the selected row by rule and new path. There
					// is no break, so the last match wins; with no match the index stays 0.
					foreach (var cond in linkedFileOpt.Conditions)
					{
						if (cond.Rule == selItem2.Rules && cond.NewFilePath == selItem2.NewFilePath)
							originalOpt_index = j;

						j += 1;
					}

					// Swaps that condition to the front so the editor opens on it: with [A1, A2,
					// A3] and A3 selected, index 2 gives [A3, A2, A1].
					if (originalOpt_index != 0)
					{
						var temp = linkedFileOpt.Conditions[0];
						linkedFileOpt.Conditions[0] = linkedFileOpt.Conditions[originalOpt_index];
						linkedFileOpt.Conditions[originalOpt_index] = temp;

					}

					// revitLinkedFiles[0] throws if no stored entry shares the selected link type.
					var win_EditLinkedFileOpt = new EditLinkedFileOpt(doc.ActiveView, doc, linkedFileOpt.Conditions, revitLinkedFiles[0].OriginalFilePath, category);
					win_EditLinkedFileOpt.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
					// OriginalOpt2 is the grid's selected row itself.
					win_EditLinkedFileOpt.OriginalOpt2 = (LinkedFile)win_LinkedFileOptionDialog.dgRevitLinks2.SelectedItem;
					var OriginalLinkedFile = new LinkedFile();
					OriginalLinkedFile.Rules = win_EditLinkedFileOpt.OriginalOpt2.Rules;
					OriginalLinkedFile.OriginalFilePath = win_EditLinkedFileOpt.OriginalOpt2.OriginalFilePath;
					OriginalLinkedFile.RevitLinkType = win_EditLinkedFileOpt.OriginalOpt2.RevitLinkType;

					var winInteropHelper = new WindowInteropHelper(win_EditLinkedFileOpt);
					winInteropHelper.Owner = uiapp.MainWindowHandle;
					bool? retVal = win_EditLinkedFileOpt.ShowDialog();
					if (retVal.GetValueOrDefault())
					{
						var theseRevitLinkedFiles = new List<LinkedFile>();
						// Same write-back rule as the add branch: both fields must be non-empty,
						// and the path and type come from EditOpt2.
						foreach (LinkedFileOptCond cond in linkedFileOpt.Conditions)
						{
							if (cond.Rule != "")
							{
								if (cond.NewFilePath != "")
								{
									var newRevitLinkedFile = new LinkedFile();
									newRevitLinkedFile.Rules = cond.Rule;
									newRevitLinkedFile.OriginalFilePath = win_EditLinkedFileOpt.EditOpt2.OriginalFilePath;
									newRevitLinkedFile.NewFilePath = cond.NewFilePath;
									newRevitLinkedFile.RevitLinkType = win_EditLinkedFileOpt.EditOpt2.RevitLinkModel2.RevitLinkType;
									theseRevitLinkedFiles.Add(newRevitLinkedFile);
								}
							}
						}
						if (theseRevitLinkedFiles.Count > 0)
						{
							SettingTools.SaveRevitLinkedFiles(doc, theseRevitLinkedFiles);
							win_LinkedFileOptionDialog.RefreshRevitLinkedFiles("");
							RefreshLabels(doc, win_LinkedFileOptionDialog.EditOpt);
						}



					}
					win_LinkedFileOptionDialog.Visibility = Visibility.Visible;
				}

				else if (request == EditLinkedFileOptRequest.DeleteRevitLink)
				{
					var win_LinkedFileOptionDialog = vLinkedFileOptionDialog;
					// Removes the stored entry first, then the same object from the dialog's bound
					// collection so the grid matches the document; no confirmation is asked here.
					SettingTools.DeleteRevitLinkedFiles(doc, win_LinkedFileOptionDialog.SelRevitLinkedFile);
					win_LinkedFileOptionDialog.RevitLinkedFiles.Remove(win_LinkedFileOptionDialog.SelRevitLinkedFile);
				}
				else if (request == EditLinkedFileOptRequest.SaveRevitLink)
				{
					// The link dialog's Save button saves the document here, in the API context.
					doc.Save();
					// The dialog's flag is cleared only after Save returns; if Save throws, the
					// outer catch runs and only the editor's flag is reset.
					vLinkedFileOptionDialog.WaitingForRevit = false;
				}
				else if (request == EditLinkedFileOptRequest.AddCADLink)
				{
					// Same flow as AddRevitLink for a CAD import picked through SelCADLinkFilter,
					// except that the dirty check shows the save and discard prompts and the type
					// is matched differently.
					string category = "";
					LinkedFileOptionDialog win_LinkedFileOptionDialog = vLinkedFileOptionDialog;
					bool Continue = true;
					if (win_LinkedFileOptionDialog.IsDirty)
					{
						if (win_LinkedFileOptionDialog.IsValid)
						{
							if (MessageBox.Show("Save changes to Linked File Option?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
							{

							}
						}
						else
						{
							// Answering No to the discard prompt ends the request without picking.
							if (MessageBox.Show("Discard changes to Linked File Option?", "Discard?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.No)
								Continue = false;

						}
					}
					if (Continue)
					{
						win_LinkedFileOptionDialog.Visibility = Visibility.Hidden;
						ISelectionFilter selFilter = new SelCADLinkFilter();

						Reference selRef = UserInput.SelectElemRef(uidoc, selFilter, "Select Link in View to Add/Edit Linked File Option");
						if (selRef == null)
						{
							if (ExtApp.thisApp.EditLinkedFileOpt != null)
								ExtApp.thisApp.EditLinkedFileOpt.WaitingForRevit = false;

							win_LinkedFileOptionDialog.WaitingForRevit = false;
							win_LinkedFileOptionDialog.Visibility = Visibility.Visible;
							return;
						}
						Element selItem = doc.GetElement(selRef);

						var linkedLotJobSheetSet = SchemaProvider.LinkedFileOptionSchema();
						var linkedLotJobSheetCondsSet = SchemaProvider.LinkedFileOptionConditionSchema();

						var fec = new FilteredElementCollector(doc);
						// Only a class filter is applied here, unlike the Revit link search, which
						// also filters by category.
						fec.OfClass(typeof(CADLinkType));
						IEntityDao linkedLotJobSheetSetDao = null;
						// CAD link types are matched on the picked element's category name rather
						// than its element name, and the first match wins.
						string selectedRevitLink = selItem.Category.Name;
						long selItemElemId = 0;
						foreach (CADLinkType revitLink in fec)
						{
							if (revitLink.Name == selItem.Category.Name)
							{
								var linkedFile = new CADLinkedFile(revitLink);
								var linkedFileDao = ElementDaoFactory.Create(revitLink);
								linkedLotJobSheetSetDao = linkedFileDao.GetEntity(linkedLotJobSheetSet);
								selItemElemId = revitLink.Id.Value;
								break;
							}
						}

						if (linkedLotJobSheetSetDao != null && linkedLotJobSheetSetDao.IsValid())
						{
							EditCADLink(uidoc, doc, uiapp, selItemElemId);

							win_LinkedFileOptionDialog.Visibility = Visibility.Visible;
							if (this != null)
								win_LinkedFileOptionDialog.WaitingForRevit = false;
						}
						else
						{// Add new

							List<ElementId> elements = new List<ElementId>();
							// The cast throws for anything that isn't an ImportInstance.
							var link = (ImportInstance)selItem;
							elements.Add(selItem.Id);

							uidoc.Selection.SetElementIds(elements);
							uidoc.RefreshActiveView();

							win_LinkedFileOptionDialog.ActiveView = doc.ActiveView;
							win_LinkedFileOptionDialog.EditOpt = OptionTools.GetLinkedFileOption(doc, selItem, false);
							win_LinkedFileOptionDialog.EditOpt.Elems.Add(selItem);

							win_LinkedFileOptionDialog.OriginalOpt = OptionTools.GetLinkedFileOption(doc, win_LinkedFileOptionDialog.EditOpt.Elem, false);
							win_LinkedFileOptionDialog.OriginalOpt.Elems.Add(selItem);
							win_LinkedFileOptionDialog.SelElemCount = win_LinkedFileOptionDialog.EditOpt.Elems.Count;

							win_LinkedFileOptionDialog.SelCond = win_LinkedFileOptionDialog.EditOpt.Conditions[0];
							win_LinkedFileOptionDialog.revitLinkedFilePathName = win_LinkedFileOptionDialog.revitLinkedFilePath;
							// The last CAD link model whose type name matches supplies the path;
							// with no match the path keeps its previous value.
							var cADLinks = new ObservableCollection<CADLinkModel>(ProjectTools.GetCADLinks(doc));
							foreach (var item in cADLinks)
							{
								if (item.CADLinkType.Name == selectedRevitLink)
									win_LinkedFileOptionDialog.revitLinkedFilePath = item.FilePath;
							}
							category = "CAD Links";


							if (this != null)
								win_LinkedFileOptionDialog.WaitingForRevit = false;

							LinkedFileOpt linkedFileOpt = OptionTools.GetLinkedFileOption(doc, doc.ActiveView, true);
							linkedFileOpt.Elems.Add(doc.ActiveView);
							linkedFileOpt.PrepareForEdit(doc);

							var win_EditLinkedFileOpt = new EditLinkedFileOpt(doc.ActiveView, doc, win_LinkedFileOptionDialog.revitLinkedFilePath, category);
							win_EditLinkedFileOpt.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
							win_EditLinkedFileOpt.OriginalLinkedFile = null;
							// Built from OriginalOpt3, which plays the part OriginalOpt2 plays for
							// Revit links; a null OriginalOpt3 throws into the outer catch.
							var OriginalLinkedFile = new CADLinkedFile();
							OriginalLinkedFile.Rules = win_EditLinkedFileOpt.OriginalOpt3.Rules;
							OriginalLinkedFile.OriginalFilePath = win_EditLinkedFileOpt.OriginalOpt3.OriginalFilePath;
							OriginalLinkedFile.NewFilePath = win_EditLinkedFileOpt.OriginalOpt3.NewFilePath;
							OriginalLinkedFile.CADLinkType = win_EditLinkedFileOpt.OriginalOpt3.CADLinkType;

							win_EditLinkedFileOpt.EditOpt = linkedFileOpt;

							win_EditLinkedFileOpt.OriginalOpt = OptionTools.GetLinkedFileOption(doc, linkedFileOpt.Elem, false);

							win_EditLinkedFileOpt.OriginalOpt.PrepareForEdit(doc);

							win_EditLinkedFileOpt.EditOpt.SelCond = linkedFileOpt.Conditions[0];

							win_EditLinkedFileOpt.IsModalDialog = true;

							win_EditLinkedFileOpt.Title = "Linked File Option";
							win_EditLinkedFileOpt.IsActiveViewLinkedFileOpt = true;
							win_EditLinkedFileOpt.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);

							var winInteropHelper = new WindowInteropHelper(win_EditLinkedFileOpt);
							winInteropHelper.Owner = uiapp.MainWindowHandle;
							bool? retVal = win_EditLinkedFileOpt.ShowDialog();
							if (retVal.GetValueOrDefault())
							{
								var theseCADLinkedFiles = new List<CADLinkedFile>();
								// Write-back keeps the conditions that have a non-empty rule and
								// path, and takes the original path and CAD link type from
								// EditOpt3.
								foreach (LinkedFileOptCond cond in linkedFileOpt.Conditions)
								{
									if (cond.Rule != "")
									{
										if (cond.NewFilePath != "")
										{
											var newCADLinkedFile = new CADLinkedFile();
											newCADLinkedFile.Rules = cond.Rule;
											newCADLinkedFile.OriginalFilePath = win_EditLinkedFileOpt.EditOpt3.OriginalFilePath;
											newCADLinkedFile.NewFilePath = cond.NewFilePath;
											newCADLinkedFile.CADLinkType = win_EditLinkedFileOpt.EditOpt3.CADLinkModel2.CADLinkType;
											theseCADLinkedFiles.Add(newCADLinkedFile);
										}
									}
								}
								if (theseCADLinkedFiles.Count > 0)
								{
									SettingTools.SaveCADLinkedFiles(doc, theseCADLinkedFiles);
									win_LinkedFileOptionDialog.RefreshCADLinkedFiles("");
									RefreshLabels(doc, win_LinkedFileOptionDialog.EditOpt);
								}
							}
							win_LinkedFileOptionDialog.Visibility = Visibility.Visible;
						}


					}
				}
				else if (request == EditLinkedFileOptRequest.EditCADLink)
				{

					// CAD version of the EditRevitLink branch, keyed on CADLinkType.Id. The
					// matching condition is not moved to the front, so the editor opens on the
					// first stored rule.
					string category = "";
					var win_LinkedFileOptionDialog = vLinkedFileOptionDialog;
					var selItem2 = new CADLinkedFile();
					selItem2 = (CADLinkedFile)win_LinkedFileOptionDialog.dgCADLinks2.SelectedItem;
					var CADLinkedFiles = SettingTools.GetCADLinkedFiles(doc);
					var newCADLinkedFiles = new List<CADLinkedFile>();
					foreach (var CADLinkedFile in CADLinkedFiles)
						newCADLinkedFiles.Add(CADLinkedFile);
					int i = 0;
					// Same snapshot-and-index filter as the Revit branch, keeping the entries
					// whose CAD link type matches the selected row.
					foreach (var CADLinkedFile in EnumerableExtensions.ToList(newCADLinkedFiles))
					{
						if (selItem2.CADLinkType.Id != CADLinkedFiles[i].CADLinkType.Id)
							newCADLinkedFiles.Remove(CADLinkedFile);
						i += 1;
					}

					CADLinkedFiles = newCADLinkedFiles;

					win_LinkedFileOptionDialog.revitLinkedFilePath = selItem2.OriginalFilePath;
					// Only ".dwg", matched case-sensitively, sets the category; other formats
					// leave it empty.
					if (win_LinkedFileOptionDialog.revitLinkedFilePath.Contains(".dwg"))
						category = "CAD Links";

					LinkedFileOpt linkedFileOpt = OptionTools.GetLinkedFileOption(doc, doc.ActiveView, true);
					linkedFileOpt.Elems.Add(doc.ActiveView);
					linkedFileOpt.PrepareForEdit(doc);
					foreach (var CADLinkedFile in CADLinkedFiles)
					{
						var cond = new LinkedFileOptCond
						{
							NewFilePath = CADLinkedFile.NewFilePath,
							Rule = CADLinkedFile.Rules
						};
						linkedFileOpt.Conditions.Add(cond);
					}
					// The same RemoveAt(0) rule as in the Revit branch drops the condition that
					// was present before the loop.
					linkedFileOpt.Conditions.RemoveAt(0);

					// CADLinkedFiles[0] throws if nothing matched the selected type.
					var win_EditLinkedFileOpt = new EditLinkedFileOpt(doc.ActiveView, doc, linkedFileOpt.Conditions, CADLinkedFiles[0].OriginalFilePath, category);
					win_EditLinkedFileOpt.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
					win_EditLinkedFileOpt.OriginalOpt3 = (CADLinkedFile)win_LinkedFileOptionDialog.dgCADLinks2.SelectedItem;
					var OriginalLinkedFile = new CADLinkedFile();
					OriginalLinkedFile.Rules = win_EditLinkedFileOpt.OriginalOpt3.Rules;
					OriginalLinkedFile.OriginalFilePath = win_EditLinkedFileOpt.OriginalOpt3.OriginalFilePath;
					OriginalLinkedFile.CADLinkType = win_EditLinkedFileOpt.OriginalOpt3.CADLinkType;

					var winInteropHelper = new WindowInteropHelper(win_EditLinkedFileOpt);
					winInteropHelper.Owner = uiapp.MainWindowHandle;
					bool? retVal = win_EditLinkedFileOpt.ShowDialog();
					if (retVal.GetValueOrDefault())
					{
						var theseCADLinkedFiles = new List<CADLinkedFile>();
						foreach (LinkedFileOptCond cond in linkedFileOpt.Conditions)
						{
							if (cond.Rule != "")
							{
								if (cond.NewFilePath != "")
								{
									var newCADLinkedFile = new CADLinkedFile();
									newCADLinkedFile.Rules = cond.Rule;
									newCADLinkedFile.OriginalFilePath = win_EditLinkedFileOpt.EditOpt3.OriginalFilePath;
									newCADLinkedFile.NewFilePath = cond.NewFilePath;
									newCADLinkedFile.CADLinkType = win_EditLinkedFileOpt.EditOpt3.CADLinkModel2.CADLinkType;
									theseCADLinkedFiles.Add(newCADLinkedFile);
								}
							}
						}
						if (theseCADLinkedFiles.Count > 0)
						{
							SettingTools.SaveCADLinkedFiles(doc, theseCADLinkedFiles);
							win_LinkedFileOptionDialog.RefreshCADLinkedFiles("");
							RefreshLabels(doc, win_LinkedFileOptionDialog.EditOpt);
						}
					}
					win_LinkedFileOptionDialog.Visibility = Visibility.Visible;
				}

				else if (request == EditLinkedFileOptRequest.DeleteCADLink)
				{
					var win_LinkedFileOptionDialog = vLinkedFileOptionDialog;
					// Deletes the stored CAD entry, then removes it from the dialog's collection
					// so the grid stays in step.
					SettingTools.DeleteCADLinkedFiles(doc, win_LinkedFileOptionDialog.SelCADLinkedFile);
					win_LinkedFileOptionDialog.CADLinkedFiles.Remove(win_LinkedFileOptionDialog.SelCADLinkedFile);
				}

			}
			catch (Exception e)
			{
				Logger.LogCritical(string.Format("Error in {0}.Execute", nameof(EditLinkedFiledOptHandler)), e);
			}

			// Clears the editor flag after success or a logged failure; the early returns above do
			// this themselves.
			if (ExtApp.thisApp.EditLinkedFileOpt != null)
				ExtApp.thisApp.EditLinkedFileOpt.WaitingForRevit = false;
		}

		/// <summary>
		/// Edit path for a picked Revit link whose type already holds an option entity. It keeps
		/// the stored entries whose link type id equals selItemElemId, opens them in a modal
		/// editor, and on OK saves each condition that has both a rule and a new path. Saved
		/// entries take the original path and link type from the first matching stored entry, not
		/// from the editor window. It throws at revitLinkedFiles[0] if none match, and Execute's
		/// catch logs that.
		/// </summary>
		private void EditRevitLink(UIDocument uidoc, Autodesk.Revit.DB.Document doc, UIApplication uiapp, long selItemElemId)
		{
			Logger.LogDebug(string.Format("{0}.{1}", nameof(EditLinkedFiledOptHandler), nameof(EditRevitLink)));
			List<LinkedFile> revitLinkedFiles;
			string category = "";
			var win_LinkedFileOptionDialog = vLinkedFileOptionDialog;
			LinkedFile selItem = new LinkedFile();

			revitLinkedFiles = SettingTools.GetRevitLinkedFiles(doc);
			var newRevitLinkedFiles = new List<LinkedFile>();
			foreach (var revitLinkedFile in revitLinkedFiles)
				newRevitLinkedFiles.Add(revitLinkedFile);
			int i = 0;
			// Snapshot iteration with i indexing the unfiltered list in step; entries whose type
			// id value differs from selItemElemId are removed.
			foreach (var revitLinkedFile in EnumerableExtensions.ToList(newRevitLinkedFiles))
			{
				if (selItemElemId != revitLinkedFiles[i].RevitLinkType.Id.Value)
					newRevitLinkedFiles.Remove(revitLinkedFile);
				i += 1;
			}

			revitLinkedFiles = newRevitLinkedFiles;
			selItem = revitLinkedFiles[0];

			win_LinkedFileOptionDialog.revitLinkedFilePath = selItem.OriginalFilePath;
			if (win_LinkedFileOptionDialog.revitLinkedFilePath.Contains(".rvt") || win_LinkedFileOptionDialog.revitLinkedFilePath.Contains(".ifc"))
				category = "RVT Links";

			LinkedFileOpt linkedFileOpt = OptionTools.GetLinkedFileOption(doc, doc.ActiveView, true);
			linkedFileOpt.Elems.Add(doc.ActiveView);
			linkedFileOpt.PrepareForEdit(doc);
			foreach (var revitLinkedFile in revitLinkedFiles)
			{
				var cond = new LinkedFileOptCond
				{
					NewFilePath = revitLinkedFile.NewFilePath,
					Rule = revitLinkedFile.Rules
				};
				linkedFileOpt.Conditions.Add(cond);
			}
			// Drops the condition that sat at index 0 before the stored rules were appended, as in
			// the Execute branches.
			linkedFileOpt.Conditions.RemoveAt(0);

			var win_EditLinkedFileOpt = new EditLinkedFileOpt(doc.ActiveView, doc, linkedFileOpt.Conditions, revitLinkedFiles[0].OriginalFilePath, category);
			win_EditLinkedFileOpt.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
			// OriginalOpt2 is taken from the dialog grid's current row, which this method does not
			// compare with selItemElemId.
			win_EditLinkedFileOpt.OriginalOpt2 = (LinkedFile)win_LinkedFileOptionDialog.dgRevitLinks2.SelectedItem;

			var winInteropHelper = new WindowInteropHelper(win_EditLinkedFileOpt);
			winInteropHelper.Owner = uiapp.MainWindowHandle;
			bool? retVal = win_EditLinkedFileOpt.ShowDialog();
			if (retVal.GetValueOrDefault())
			{
				var theseRevitLinkedFiles = new List<LinkedFile>();
				foreach (LinkedFileOptCond cond in linkedFileOpt.Conditions)
				{
					if (cond.Rule != "")
					{
						if (cond.NewFilePath != "")
						{
							var newRevitLinkedFile = new LinkedFile();
							newRevitLinkedFile.Rules = cond.Rule;
							newRevitLinkedFile.OriginalFilePath = selItem.OriginalFilePath;
							newRevitLinkedFile.NewFilePath = cond.NewFilePath;
							newRevitLinkedFile.RevitLinkType = selItem.RevitLinkType;
							theseRevitLinkedFiles.Add(newRevitLinkedFile);
						}
					}
				}
				if (theseRevitLinkedFiles.Count > 0)
				{
					SettingTools.SaveRevitLinkedFiles(doc, theseRevitLinkedFiles);
					win_LinkedFileOptionDialog.RefreshRevitLinkedFiles("");
					// Labels are redrawn for the dialog's EditOpt.
					RefreshLabels(doc, win_LinkedFileOptionDialog.EditOpt);
				}
			}
		}

		/// <summary>
		/// CAD counterpart of EditRevitLink: it filters the stored CAD entries by CADLinkType id
		/// value and saves with the first match's original path and link type.
		/// </summary>
		private void EditCADLink(UIDocument uidoc, Autodesk.Revit.DB.Document doc, UIApplication uiapp, long selItemElemId)
		{
			Logger.LogDebug(string.Format("{0}.{1}", nameof(EditLinkedFiledOptHandler), nameof(EditCADLink)));
			List<CADLinkedFile> CADLinkedFiles;
			string category = "";
			var win_LinkedFileOptionDialog = vLinkedFileOptionDialog;
			CADLinkedFile selItem = new CADLinkedFile();

			CADLinkedFiles = SettingTools.GetCADLinkedFiles(doc);
			var newCADLinkedFiles = new List<CADLinkedFile>();
			foreach (var CADLinkedFile in CADLinkedFiles)
				newCADLinkedFiles.Add(CADLinkedFile);
			int i = 0;
			foreach (var CADLinkedFile in EnumerableExtensions.ToList(newCADLinkedFiles))
			{
				if (selItemElemId != CADLinkedFiles[i].CADLinkType.Id.Value)
					newCADLinkedFiles.Remove(CADLinkedFile);
				i += 1;
			}

			CADLinkedFiles = newCADLinkedFiles;
			selItem = CADLinkedFiles[0];

			win_LinkedFileOptionDialog.revitLinkedFilePath = selItem.OriginalFilePath;
			if (win_LinkedFileOptionDialog.revitLinkedFilePath.Contains(".dwg"))
				category = "CAD Links";

			LinkedFileOpt linkedFileOpt = OptionTools.GetLinkedFileOption(doc, doc.ActiveView, true);
			linkedFileOpt.Elems.Add(doc.ActiveView);
			linkedFileOpt.PrepareForEdit(doc);
			foreach (var CADLinkedFile in CADLinkedFiles)
			{
				var cond = new LinkedFileOptCond
				{
					NewFilePath = CADLinkedFile.NewFilePath,
					Rule = CADLinkedFile.Rules
				};
				linkedFileOpt.Conditions.Add(cond);
			}
			linkedFileOpt.Conditions.RemoveAt(0);

			var win_EditLinkedFileOpt = new EditLinkedFileOpt(doc.ActiveView, doc, linkedFileOpt.Conditions, CADLinkedFiles[0].OriginalFilePath, category);
			win_EditLinkedFileOpt.lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
			win_EditLinkedFileOpt.OriginalOpt3 = (CADLinkedFile)win_LinkedFileOptionDialog.dgCADLinks2.SelectedItem;

			var winInteropHelper = new WindowInteropHelper(win_EditLinkedFileOpt);
			winInteropHelper.Owner = uiapp.MainWindowHandle;
			bool? retVal = win_EditLinkedFileOpt.ShowDialog();
			if (retVal.GetValueOrDefault())
			{
				var theseCADLinkedFiles = new List<CADLinkedFile>();
				foreach (LinkedFileOptCond cond in linkedFileOpt.Conditions)
				{
					if (cond.Rule != "")
					{
						if (cond.NewFilePath != "")
						{
							var newCADLinkedFile = new CADLinkedFile();
							newCADLinkedFile.CADLinkType = selItem.CADLinkType;
							newCADLinkedFile.Rules = cond.Rule;
							newCADLinkedFile.OriginalFilePath = selItem.OriginalFilePath;
							newCADLinkedFile.NewFilePath = cond.NewFilePath;
							theseCADLinkedFiles.Add(newCADLinkedFile);
						}
					}
				}
				if (theseCADLinkedFiles.Count > 0)
				{
					SettingTools.SaveCADLinkedFiles(doc, theseCADLinkedFiles);
					win_LinkedFileOptionDialog.RefreshCADLinkedFiles("");
					// Unlike EditRevitLink, labels are redrawn for the active-view option that was
					// just edited, not for the dialog's EditOpt.
					RefreshLabels(doc, linkedFileOpt);
				}
			}
		}

		/// <summary>
		/// Writes the editor window's current option, then reloads OriginalOpt from the document so
		/// the window's baseline matches what was just stored. Everything runs in one transaction
		/// group that Assimilate merges into a single undo step, including the label transaction
		/// opened by RefreshLabels.
		/// </summary>
		private void SaveOption(UIDocument uidoc)
		{
			Logger.LogDebug(string.Format("{0}.{1}", nameof(EditLinkedFiledOptHandler), nameof(SaveOption)));
			Autodesk.Revit.DB.Document doc = uidoc.Document;
			LinkedFileOpt opt = ExtApp.thisApp.EditLinkedFileOpt.EditOpt;
			using (TransactionGroup tg = new TransactionGroup(doc, "Save Linked File Option"))
			{
				tg.Start();

				OptionTools.SaveLinkedFileOptions(doc, opt);
				ExtApp.thisApp.EditLinkedFileOpt.OriginalOpt = OptionTools.GetLinkedFileOption(doc, opt.Elem, false);

				var elements = new List<ElementId>();
				// Elements deleted since the option was loaded fail IsValidObject and are left out
				// of the reselection.
				foreach (Element elem in opt.Elems)
					if (elem.IsValidObject)
						elements.Add(elem.Id);

				uidoc.Selection.SetElementIds(elements);

				RefreshLabels(doc, opt);

				tg.Assimilate();
			}
		}

		/// <summary>
		/// Replaces the option labels in the active view: every "LinkedFileOptionLabel" label there
		/// is deleted, then labels are added for EditOpt alone, so labels of any other option in
		/// that view disappear. Both steps run inside one transaction.
		/// </summary>
		private void RefreshLabels(Autodesk.Revit.DB.Document doc, LinkedFileOpt EditOpt)
		{
			Logger.LogDebug(string.Format("{0}.{1}", nameof(EditLinkedFiledOptHandler), nameof(RefreshLabels)));
			var optList = new List<LinkedFileOpt>();
			var fileList = new List<LinkedFile>();

			optList.Add(EditOpt);

			using (Transaction t = new Transaction(doc, "Refresh Linked File Option Labels"))
			{
				t.Start();
				OptionLabelTools.DeleteOptionLabels(doc, "LinkedFileOptionLabel", doc.ActiveView, null);
				OptionLabelTools.AddLinkedFileOptionLabels(doc, optList);
				t.Commit();
			}
		}

		/// <summary>
		/// Name Revit asks of the handler; this one returns null.
		/// </summary>
		public String GetName()
		{
			return null;
		}
	}

	
}
