/*
 * Hosts a Revit dockable page for editing the option groups, option selections, option packages
 * and option sets held in the spec file named by lspecFile. Edits to that file go straight through
 * GarbeRenXml and EditOptionTools on the UI thread. Afterwards the page either rebuilds its
 * option-set tree with ReloadOptSets or asks for a full refresh. Work that must touch the open
 * Revit project goes through the one shared m_Handler: a method fills its request kind and
 * payload, sets WaitingForRevit, and only then calls m_ExEvent.Raise. The ICommand properties are
 * the entry points the markup binds to, and each passes its work to a private worker method.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Runtime.CompilerServices;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.Views;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.QcOptionSets.ViewModels;
using GarbeRen.Revit.ViewModels;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Views
{
	/// <summary>
	/// Page that Revit docks as a pane and that serves as its own DataContext, so the markup binds
	/// directly to the dependency properties and commands declared here.
	/// </summary>
	[global::Microsoft.VisualBasic.CompilerServices.DesignerGenerated()]
	public class EditOptionsPanel : System.Windows.Controls.Page, IDockablePaneProvider, System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector
	{
		/// <summary>
		/// Shared request object for every Revit-side operation in this class. Its request kind,
		/// the panel reference and any payload (find/replace codes, old and new sets, the batch
		/// dialog) must all be written before m_ExEvent.Raise, because the handler reads them later
		/// when Revit runs it.
		/// </summary>
		public EditOptionPanelHandler m_Handler;
		/// <summary>
		/// Raise only queues the handler, and Revit runs it later in its own API context. Code that
		/// follows a Raise call in this class therefore runs before the request has been processed.
		/// </summary>
		public ExternalEvent m_ExEvent;
		/// <summary>
		/// Set to true by every method here that raises a request, except the pipeline sync. Within
		/// this class it is set back to false only in BatchEditAddRemoveOption, on the path where
		/// no set needs a Revit rename.
		/// </summary>
		public static readonly System.Windows.DependencyProperty WaitingForRevitProperty = System.Windows.DependencyProperty.Register("WaitingForRevit", typeof(bool), typeof(EditOptionsPanel));
		/// <summary>
		/// Path of the spec file that every read and write in this panel uses. In EditOpt, when it
		/// is empty, the option-selection branch writes nothing and does not refresh.
		/// </summary>
		public static readonly System.Windows.DependencyProperty lspecFileProperty = System.Windows.DependencyProperty.Register("lspecFile", typeof(string), typeof(EditOptionsPanel));
		/// <summary>
		/// Registered with a change callback, so assigning a new document path starts a full
		/// refresh through OnDocPathChanged.
		/// </summary>
		public static readonly System.Windows.DependencyProperty DocPathProperty = System.Windows.DependencyProperty.Register("DocPath", typeof(string), typeof(EditOptionsPanel), new System.Windows.FrameworkPropertyMetadata(new System.Windows.PropertyChangedCallback(OnDocPathChanged)));
		public static readonly System.Windows.DependencyProperty OptGroupsProperty = System.Windows.DependencyProperty.Register("OptGroups", typeof(ObservableCollection<OptGroup>), typeof(EditOptionsPanel));
		public static readonly System.Windows.DependencyProperty OptPackageGroupsProperty = System.Windows.DependencyProperty.Register("OptPackageGroups", typeof(ObservableCollection<OptPackageGroup>), typeof(EditOptionsPanel));
		public static readonly System.Windows.DependencyProperty OptSetsProperty = System.Windows.DependencyProperty.Register("OptSets", typeof(ObservableCollection<OptSet>), typeof(EditOptionsPanel));
		public static readonly System.Windows.DependencyProperty OptSetsGroupedProperty = System.Windows.DependencyProperty.Register("OptSetsGrouped", typeof(OptSetGroup), typeof(EditOptionsPanel));
		/// <summary>
		/// Holds OptGroup entries that serve as grouping levels for OptSetsGrouped.
		/// AddOptSetGroupCommand keeps its count below the count of OptGroups.
		/// </summary>
		public static readonly System.Windows.DependencyProperty OptSetGroupsProperty = System.Windows.DependencyProperty.Register("OptSetGroups", typeof(ObservableCollection<OptGroup>), typeof(EditOptionsPanel));
		/// <summary>
		/// Gates SyncPipelineOptsCommand through its CanExecute; the constructor sets it to false.
		/// </summary>
		public static readonly System.Windows.DependencyProperty IsPipelineEnabledProperty = System.Windows.DependencyProperty.Register("IsPipelineEnabled", typeof(bool), typeof(EditOptionsPanel));
		public static readonly System.Windows.DependencyProperty IsRepathProperty = System.Windows.DependencyProperty.Register("IsRepath", typeof(bool), typeof(EditOptionsPanel));
		public static readonly System.Windows.DependencyProperty QcViewModelProperty = System.Windows.DependencyProperty.Register("QcViewModel", typeof(QcOptionSetsViewModel), typeof(EditOptionsPanel));

		/// <summary>
		/// Revit calls this when the pane is registered. It makes this page the pane's content and
		/// docks the pane on the right at first.
		/// </summary>
		public void SetupDockablePane(DockablePaneProviderData data)
		{
			data.FrameworkElement = this;
			data.InitialState = new DockablePaneState();
			data.InitialState.DockPosition = DockPosition.Right;
		}

		public bool WaitingForRevit
		{
			get
			{
				return Conversions.ToBoolean(GetValue(WaitingForRevitProperty));
			}
			set
			{
				SetValue(WaitingForRevitProperty, value);
			}
		}

		public string lspecFile
		{
			get
			{
				return Conversions.ToString(GetValue(lspecFileProperty));
			}
			set
			{
				SetValue(lspecFileProperty, value);
			}
		}

		public string DocPath
		{
			get
			{
				return Conversions.ToString(GetValue(DocPathProperty));
			}
			set
			{
				SetValue(DocPathProperty, value);
			}
		}

		/// <summary>
		/// WPF invokes this only when the effective value really changes. Assigning the same path
		/// again does not refresh, while any real change, including a change to null, queues a
		/// RefreshMainPage request.
		/// </summary>
		private static void OnDocPathChanged(System.Windows.DependencyObject d, System.Windows.DependencyPropertyChangedEventArgs e)
		{
			// The callback is registered only on this type's DocPath property, so d is an
			// EditOptionsPanel.
			var editPanel = (EditOptionsPanel)d;
			editPanel.RefreshAll();
		}

		public ObservableCollection<OptGroup> OptGroups
		{
			get => (ObservableCollection<OptGroup>)GetValue(OptGroupsProperty);
			set => SetValue(OptGroupsProperty, value);
		}

		public ObservableCollection<OptPackageGroup> OptPackageGroups
		{
			get => (ObservableCollection<OptPackageGroup>)GetValue(OptPackageGroupsProperty);
			set => SetValue(OptPackageGroupsProperty, value);
		}

		public ObservableCollection<OptSet> OptSets
		{
			get => (ObservableCollection<OptSet>)GetValue(OptSetsProperty);
			set => SetValue(OptSetsProperty, value);
		}

		public OptSetGroup OptSetsGrouped
		{
			get => (OptSetGroup)GetValue(OptSetsGroupedProperty);
			set => SetValue(OptSetsGroupedProperty, value);
		}

		public ObservableCollection<OptGroup> OptSetGroups
		{
			get => (ObservableCollection<OptGroup>)GetValue(OptSetGroupsProperty);
			set => SetValue(OptSetGroupsProperty, value);
		}

		public bool IsPipelineEnabled
		{
			get => Conversions.ToBoolean(GetValue(IsPipelineEnabledProperty));
			set => SetValue(IsPipelineEnabledProperty, value);
		}

		public bool IsRepath
		{
			get => Conversions.ToBoolean(GetValue(IsRepathProperty));
			set => SetValue(IsRepathProperty, value);
		}

		public QcOptionSetsViewModel QcViewModel
		{
			get => (QcOptionSetsViewModel)GetValue(QcViewModelProperty);
			set => SetValue(QcViewModelProperty, value);
		}

		/// <summary>
		/// Reloads the panel by sending RefreshMainPage to Revit rather than reading the spec file
		/// here. It is the common tail of most edits, so the tree contents update only after Revit
		/// has run the handler.
		/// </summary>
		public void RefreshAll()
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(RefreshAll)}", null);
			WaitingForRevit = true;
			// The handler gets a reference back to this panel, which is how the Revit-side work
			// can reach it. The fields are set before Raise because the handler reads them when it
			// runs.
			m_Handler.dpEditOptions = this;
			m_Handler.request = EditOptionsPanelRequest.RefreshMainPage;
			m_ExEvent.Raise();
		}

		/// <summary>
		/// Attached to both the Checked and the Unchecked event of the toggle in each options tree
		/// item. A change in either direction re-evaluates the selection against OptGroups.
		/// </summary>
		public void tvOptions_Checked(object sender, System.Windows.RoutedEventArgs e)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(tvOptions_Checked)}", null);
			EvalSelections.EvalOptions(RuntimeHelpers.GetObjectValue(sender), OptGroups, false);
		}

		/// <summary>
		/// Opens the editor for whatever node is selected. EditOpt ignores nodes that are neither
		/// OptGroup nor OptSel, and it ignores linked nodes.
		/// </summary>
		private void tvOptions_MouseDoubleClick(object sender, System.Windows.Input.MouseButtonEventArgs e)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(tvOptions_MouseDoubleClick)}", null);
			var obj = RuntimeHelpers.GetObjectValue(((System.Windows.Controls.TreeView)sender).SelectedItem);
			EditOpt(RuntimeHelpers.GetObjectValue(obj));
		}

		/// <summary>
		/// Like tvOptions_Checked, it runs on both check and uncheck, and it evaluates against
		/// OptPackageGroups.
		/// </summary>
		public void tvOptionPackages_Checked(object sender, System.Windows.RoutedEventArgs e)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(tvOptionPackages_Checked)}", null);
			EvalSelections.EvalOptionPackages(RuntimeHelpers.GetObjectValue(sender), OptPackageGroups);
		}

		/// <summary>
		/// Passes the selected package group or package to EditPackage, which refreshes whatever
		/// the node type.
		/// </summary>
		private void tvOptionPackages_MouseDoubleClick(object sender, System.Windows.Input.MouseButtonEventArgs e)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(tvOptionPackages_MouseDoubleClick)}", null);
			var obj = RuntimeHelpers.GetObjectValue(((System.Windows.Controls.TreeView)sender).SelectedItem);
			EditPackage(RuntimeHelpers.GetObjectValue(obj));
		}

		/// <summary>
		/// Runs the edit dialog for a group or selection and, when its code has changed, carries
		/// the new code into the spec file's rules, sets and packages. If the user agrees, it then
		/// asks Revit to run a project-wide find/replace. Linked items are left untouched.
		/// </summary>
		private void EditOpt(object obj)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(EditOpt)}", null);
			if (obj is OptGroup optGroup)
			{
				if (!optGroup.IsLinked)
				{
					// The edited result comes back as a new object, and the original optGroup
					// keeps the old code for the comparison below.
					var newOpt = EditOptionTools.EditOptGroup(optGroup, this.lspecFile, true);
					// The code comparison is case-insensitive because both sides are lowered
					// first. For example, "AB" renamed to "ab" counts as unchanged and only
					// refreshes. A group whose old code is empty also skips straight to the
					// refresh.
					if (!string.IsNullOrEmpty(optGroup.Code) && Operators.CompareString(optGroup.Code.ToLower(), newOpt.Code.ToLower(), false) != 0)
					{
						// The spec file's selection rules are rewritten before the user is asked,
						// so this change stays in the file even if the user answers No.
						GarbeRenXml.FindReplaceOptSelRules(this.lspecFile, new OptSel(optGroup.Code.ToLower(), "", false), new OptSel(newOpt.Code.ToLower(), "", false));
						// Yes sends a FindReplace request to Revit in place of a refresh. No
						// refreshes only, which leaves the project's rules unchanged.
						if (System.Windows.MessageBox.Show("Execute Find/Replace option rule in project?", "Option Group Code Changed", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question) == System.Windows.MessageBoxResult.Yes)
						{
							WaitingForRevit = true;
							m_Handler.dpEditOptions = this;
							// The original-case old and new codes go to the handler, not the
							// lowered forms used for the comparison.
							m_Handler.FindRule = optGroup.Code;
							m_Handler.ReplaceRule = newOpt.Code;
							m_Handler.request = EditOptionsPanelRequest.FindReplace;
							m_ExEvent.Raise();
						}
						else
						{
							RefreshAll();
						}
					}
					else
					{
						RefreshAll();
					}
				}
			}
			else if (obj is OptSel optSel)
			{
				// Linked selections are skipped entirely, so no refresh happens either.
				if (!optSel.IsLinked)
				{
					var newOption = EditOptionTools.EditOptSel(optSel, this.lspecFile, true);
					// Nothing is written or refreshed when there is no spec file path.
					if (!string.IsNullOrEmpty(this.lspecFile))
					{
						// Sets and rules are updated on every edit, even when the code is
						// unchanged, so name or other changes also reach the sets and rules that
						// hold this selection.
						GarbeRenXml.FindReplaceOptSet(this.lspecFile, optSel, newOption);
						GarbeRenXml.FindReplaceOptSelRules(this.lspecFile, optSel, newOption);
						// Packages are rewritten only on a code change, which uses the same
						// case-insensitive comparison as in the group branch.
						if (Operators.CompareString(optSel.Code.ToLower(), newOption.Code.ToLower(), false) != 0)
						{
							GarbeRenXml.FindReplaceOptPackage(this.lspecFile, optSel, newOption);
							if (System.Windows.MessageBox.Show("Execute Find/Replace option rule in project?", "Option Code Changed", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question) == System.Windows.MessageBoxResult.Yes)
							{
								WaitingForRevit = true;
								m_Handler.dpEditOptions = this;
								m_Handler.FindRule = optSel.Code;
								m_Handler.ReplaceRule = newOption.Code;
								m_Handler.request = EditOptionsPanelRequest.FindReplace;
								m_ExEvent.Raise();
							}
							else
							{
								RefreshAll();
							}
						}
						else
						{
							RefreshAll();
						}
					}
				}
			}
		}

		/// <summary>
		/// Raises a FindReplace request with both rule strings empty, unlike EditOpt, which passes
		/// the old and new codes.
		/// </summary>
		private void FindAndReplace()
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(FindAndReplace)}", null);
			WaitingForRevit = true;
			m_Handler.dpEditOptions = this;
			m_Handler.FindRule = "";
			m_Handler.ReplaceRule = "";
			m_Handler.request = EditOptionsPanelRequest.FindReplace;
			m_ExEvent.Raise();
		}

		/// <summary>
		/// Deletes a group or selection through EditOptionTools. When that call reports success, it
		/// asks whether to delete the option sets and packages that use the removed selections or
		/// to keep them. It then refreshes.
		/// </summary>
		private void DelOpt(object obj)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(DelOpt)}", null);
			if (obj is OptGroup optGroup)
			{
				// All cleanup and the refresh happen only when DelOptGroup returns true.
				if (EditOptionTools.DelOptGroup(optGroup, this.lspecFile))
				{
					// Only non-linked selections of the group take part in the cleanup. If there
					// are none, no question is asked, but the panel still refreshes.
					var list = optGroup.OptSels.Where(os => !os.IsLinked).ToList();
					if (list.Count > 0)
					{
						if (System.Windows.MessageBox.Show($"Delete Option Sets/Packages that contain Option Selections from the '{optGroup.Name}' Option Group?\r\n\r\nWarning:\r\n\r\nBy selecting 'Yes', GarbeRen will remove any option set/option package that contain Option Selections from the '{optGroup.Name}' Option Group.\r\n\r\nBy selecting 'No', GarbeRen will remove options contained within the '{optGroup.Name}' Option Group from option sets/packages but will preserve the option set/package.", "GarbeRen", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question) == System.Windows.MessageBoxResult.Yes)
						{
							// For each selection, every set that contains it is deleted first and
							// then every package.
							foreach (var os in list)
							{
								foreach (var item in GarbeRenXml.GetOptSetsContaining(this.lspecFile, os))
								{
									GarbeRenXml.DelOptSet(this.lspecFile, item);
								}
								// The package lookup is null-checked and then called again to
								// iterate, so it reads the spec file twice per selection.
								if (GarbeRenXml.GetOptPackagesContaining(this.lspecFile, os) != null)
								{
									foreach (var item2 in GarbeRenXml.GetOptPackagesContaining(this.lspecFile, os))
									{
										GarbeRenXml.DelOptPackage(this.lspecFile, item2);
									}
								}
							}
						}
						else
						{
							// The No path resaves each containing package and then each set,
							// passing the same object as both the old and the new value, instead
							// of deleting it.
							foreach (var os in list)
							{
								if (GarbeRenXml.GetOptPackagesContaining(this.lspecFile, os) != null)
								{
									foreach (var item3 in GarbeRenXml.GetOptPackagesContaining(this.lspecFile, os))
									{
										GarbeRenXml.EditOptPackage(this.lspecFile, item3, item3);
									}
								}
								foreach (var item4 in GarbeRenXml.GetOptSetsContaining(this.lspecFile, os))
								{
									GarbeRenXml.EditOptSet(this.lspecFile, item4, item4);
								}
							}
						}
					}
					// Reached whenever the group deletion succeeded, whichever answer was given.
					RefreshAll();
				}
			}
			else if (obj is OptSel optSel)
			{
				// Same pattern as the group branch, but for a single selection. No non-linked
				// filter applies here, because DeleteOptCommand_CanExecute already rejects linked
				// and default selections.
				if (EditOptionTools.DelOptSel(optSel, this.lspecFile))
				{
					if (System.Windows.MessageBox.Show($"Delete Option Sets/Packages that contain the '{optSel.Name}' Option Selection?\r\n\r\nWarning:\r\n\r\nBy selecting 'Yes', GarbeRen will remove any option set/option package associated with the '{optSel.Name}' option selection.\r\n\r\nBy selecting 'No', GarbeRen will remove the '{optSel.Name}' option selection from within any associated option sets/packages but will preserve the option set/package.", "GarbeRen", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question) == System.Windows.MessageBoxResult.Yes)
					{
						foreach (var item5 in GarbeRenXml.GetOptSetsContaining(this.lspecFile, optSel))
						{
							GarbeRenXml.DelOptSet(this.lspecFile, item5);
						}
						// In the Yes path sets are deleted before packages, and in the No path
						// below packages are resaved before sets.
						if (GarbeRenXml.GetOptPackagesContaining(this.lspecFile, optSel) != null)
						{
							foreach (var item6 in GarbeRenXml.GetOptPackagesContaining(this.lspecFile, optSel))
							{
								GarbeRenXml.DelOptPackage(this.lspecFile, item6);
							}
						}
					}
					else
					{
						if (GarbeRenXml.GetOptPackagesContaining(this.lspecFile, optSel) != null)
						{
							foreach (var item7 in GarbeRenXml.GetOptPackagesContaining(this.lspecFile, optSel))
							{
								GarbeRenXml.EditOptPackage(this.lspecFile, item7, item7);
							}
						}
						foreach (var item8 in GarbeRenXml.GetOptSetsContaining(this.lspecFile, optSel))
						{
							GarbeRenXml.EditOptSet(this.lspecFile, item8, item8);
						}
					}
					RefreshAll();
				}
			}
		}

		/// <summary>
		/// The returned objects are not used further. The panel refreshes for any obj, including
		/// types that match neither branch.
		/// </summary>
		private void EditPackage(object obj)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(EditPackage)}", null);
			if (obj is OptPackageGroup optPackageGroup)
			{
				var newOpt = EditOptionTools.EditOptPackageGroup(optPackageGroup, this.lspecFile);
			}
			else if (obj is OptPackage optPackage)
			{
				var newOpt = EditOptionTools.EditOptPackage(optPackage, this.lspecFile);
			}
			RefreshAll();
		}

		/// <summary>
		/// Unlike EditPackage, it refreshes only when obj is a package group or a package.
		/// </summary>
		private void DelPackage(object obj)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(DelPackage)}", null);
			if (obj is OptPackageGroup optPackageGroup)
			{
				EditOptionTools.DelOptPackageGroup(optPackageGroup, this.lspecFile);
				RefreshAll();
			}
			else if (obj is OptPackage optPackage)
			{
				EditOptionTools.DelOptPackage(optPackage, this.lspecFile);
				RefreshAll();
			}
		}

		/// <summary>
		/// Rebuilds the option-set tree straight from the spec file, without a Revit round trip.
		/// Most option-set edits and the grouping-level selector use this.
		/// </summary>
		private void ReloadOptSets()
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(ReloadOptSets)}", null);
			OptSets = GarbeRenXml.GetOptSets(this.lspecFile);
			// The tree is grouped by the current OptSetGroups levels, so changing those levels
			// needs this call to show the new grouping.
			OptSetsGrouped.BuildOptSetTree(OptSets.ToList<OptSet>(), OptSetGroups.ToList<OptGroup>(), false);
		}

		/// <summary>
		/// Only OptSet nodes open the editor; double-clicking a grouping node does nothing. Errors
		/// are logged as warnings and not shown to the user.
		/// </summary>
		private void tvOptSets_MouseDoubleClick(object sender, System.Windows.Input.MouseButtonEventArgs e)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(tvOptSets_MouseDoubleClick)}", null);
			try
			{
				var obj = RuntimeHelpers.GetObjectValue(((System.Windows.Controls.TreeView)sender).SelectedItem);
				if (obj is OptSet)
				{
					EditOptSet((OptSet)obj);
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				Exception ex2 = ex;
				Logger.LogWarning(ex2);
				ProjectData.ClearProjectError();
			}
		}

		/// <summary>
		/// Opens the option-set dialog for a brand-new set. Only a true dialog result adds the set
		/// to the spec file and reloads the tree.
		/// </summary>
		private void AddOptSet()
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(AddOptSet)}", null);
			try
			{
				var editOptSet = new GarbeRen.Common.Views.EditOptSet();
				editOptSet.lspecFile = this.lspecFile;
				// A fresh OptSet in both slots marks the dialog's work as a new set, not an edit
				// of an existing one.
				editOptSet.OriginalOptSet = new OptSet();
				editOptSet.tmpOptSet = new OptSet();
				// The null second argument means no existing selections are passed, whereas the
				// copy and edit paths pass the source set's selections here.
				editOptSet.OptGroups = GarbeRenXml.GetOptGroups(this.lspecFile, null, null, true);
				editOptSet.IsRevitProject = true;
				bool? flag = editOptSet.ShowDialog();
				// Turns the nullable result into true only when the dialog returned true. For
				// example, true gives true, while false or null give null, and GetValueOrDefault
				// turns null into false.
				bool? flag2 = flag.GetValueOrDefault() == true ? new bool?(flag.GetValueOrDefault()) : default;
				if (flag2.GetValueOrDefault())
				{
					GarbeRenXml.AddOptSet(this.lspecFile, editOptSet.tmpOptSet);
					ReloadOptSets();
				}
				// The dialog's DataContext is cleared on both accept and cancel, but not if an
				// exception was thrown earlier.
				editOptSet.DataContext = null;
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				Exception ex2 = ex;
				// Unlike the double-click handler, a failure here shows an error dialog as well as
				// being logged.
				Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("adding option set");
				Logger.LogError("AddOptSet", ex2);
				ProjectData.ClearProjectError();
			}
		}

		/// <summary>
		/// Opens the same dialog seeded with the source set's code, name, description, ForMaterials
		/// and selections. An accepted result is added as a new set, while the source set is left
		/// as it was.
		/// </summary>
		private void CopyOptSet(OptSet ost)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(CopyOptSet)}", null);
			try
			{
				var editOptSet = new GarbeRen.Common.Views.EditOptSet();
				editOptSet.lspecFile = this.lspecFile;
				editOptSet.IsRevitProject = true;
				// The empty OriginalOptSet is the difference from EditOptSet, which passes the
				// real source set here.
				editOptSet.OriginalOptSet = new OptSet();
				editOptSet.tmpOptSet = new OptSet();
				// Only these four values are copied; the selections reach the dialog through
				// GetOptGroups below.
				var optSet = new OptSet(ost.Code, ost.Name)
				{
					Description = ost.Description,
					ForMaterials = ost.ForMaterials
				};
				editOptSet.tmpOptSet = optSet;
				editOptSet.OptGroups = GarbeRenXml.GetOptGroups(this.lspecFile, ost.OptSels.ToList<OptSel>(), null, true);
				bool? flag = editOptSet.ShowDialog();
				bool? flag2 = flag.GetValueOrDefault() == true ? new bool?(flag.GetValueOrDefault()) : default;
				if (flag2.GetValueOrDefault())
				{
					GarbeRenXml.AddOptSet(this.lspecFile, editOptSet.tmpOptSet);
					ReloadOptSets();
				}
				editOptSet.DataContext = null;
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				Exception ex2 = ex;
				Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("copying option set");
				Logger.LogError("CopyOptSet", ex2);
				ProjectData.ClearProjectError();
			}
		}

		/// <summary>
		/// Edits an existing set in the dialog and, on acceptance, passes the original and the
		/// edited copy to RenameOptionSet. That method saves the change and tells Revit when Code,
		/// Name or Description differ.
		/// </summary>
		private void EditOptSet(OptSet ost)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(EditOptSet)}", null);
			try
			{
				var editOptSet = new GarbeRen.Common.Views.EditOptSet();
				editOptSet.lspecFile = this.lspecFile;
				// The real set is kept as the original so that RenameOptionSet can compare it
				// against the edited copy afterwards.
				editOptSet.OriginalOptSet = ost;
				editOptSet.IsRevitProject = true;
				// This local is the same object assigned to tmpOptSet below, and it is what
				// RenameOptionSet receives as the new set.
				var optSet = new OptSet(ost.Code, ost.Name)
				{
					ForMaterials = ost.ForMaterials,
					Description = ost.Description
				};
				editOptSet.tmpOptSet = optSet;
				editOptSet.OptGroups = GarbeRenXml.GetOptGroups(this.lspecFile, ost.OptSels.ToList<OptSel>(), null, true);
				bool? flag = editOptSet.ShowDialog();
				bool? flag2 = flag.GetValueOrDefault() == true ? new bool?(flag.GetValueOrDefault()) : default;
				if (flag2.GetValueOrDefault())
				{
					RenameOptionSet(ost, optSet);
				}
				editOptSet.DataContext = null;
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				Exception ex2 = ex;
				Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("editing option set");
				Logger.LogError("EditOptSet", ex2);
				ProjectData.ClearProjectError();
			}
		}

		/// <summary>
		/// Asks for confirmation, then deletes one set and reloads the tree. Failures show an error
		/// dialog and are logged.
		/// </summary>
		private void DelOptSet(OptSet ost)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(DelOptSet)}", null);
			if (System.Windows.MessageBox.Show("Delete Option Set?", "", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question) == System.Windows.MessageBoxResult.Yes)
			{
				try
				{
					GarbeRenXml.DelOptSet(this.lspecFile, ost);
					ReloadOptSets();
				}
				catch (Exception ex)
				{
					ProjectData.SetProjectError(ex);
					Exception ex2 = ex;
					Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("deleting option set");
					Logger.LogError("DelOptSet", ex2);
					ProjectData.ClearProjectError();
				}
			}
		}

		/// <summary>
		/// Runs the add-option-set wizard on the spec file. The tree is reloaded whatever the
		/// wizard's result.
		/// </summary>
		private void OptSetWizard()
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(OptSetWizard)}", null);
			var addOptSetWizard = new GarbeRen.Common.Views.AddOptSetWizard(true);
			addOptSetWizard.lspecFile = this.lspecFile;
			addOptSetWizard.tmpOptGroups = GarbeRenXml.GetOptGroups(this.lspecFile, null, null, true);
			addOptSetWizard.IsRevit = true;
			// The wizard's return value is ignored, so a cancelled wizard still leads to a reload.
			addOptSetWizard.ShowDialog();
			ReloadOptSets();
			addOptSetWizard.DataContext = null;
		}

		/// <summary>
		/// Opens the bulk option-set dialog for the given sets, or with null as
		/// AddMultipleOptSetCommand uses it. On acceptance, it stores the chosen code-generation
		/// mode in m_Handler and asks Revit to save it.
		/// </summary>
		private void OpenBulkOptionSetDialog(ObservableCollection<OptSet> editOptSets = null)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(OpenBulkOptionSetDialog)}", null);
			// The handler's current mode is passed in as the starting choice, so the last accepted
			// mode carries over to the next opening.
			var bulkOptionSet = new BulkOptionSet(lspecFile, editOptSets, m_Handler.InitAutoGenerateCode);
			bulkOptionSet.ShowDialog();

			// Nothing is saved unless the dialog returned true and its DataContext is a
			// BulkOptionSetViewModel.
			if (bulkOptionSet.DataContext is BulkOptionSetViewModel vm && bulkOptionSet.DialogResult == true)
			{
				// The first true flag wins in the order Abbreviation, OptionNumber, Manual. If
				// none is true, the previous mode stays, but the save request is still raised.
				if (vm.IsAbbreviation) m_Handler.InitAutoGenerateCode = EnumAutoGenerateCode.Abbreviation;
				else if (vm.IsOptionNumber) m_Handler.InitAutoGenerateCode = EnumAutoGenerateCode.OptionNumber;
				else if (vm.IsManual) m_Handler.InitAutoGenerateCode = EnumAutoGenerateCode.Manual;

				WaitingForRevit = true;
				m_Handler.dpEditOptions = this;
				m_Handler.request = EditOptionsPanelRequest.SaveAutoGenerateCode;
				m_ExEvent.Raise();
			}
			bulkOptionSet.DataContext = null;
		}

		/// <summary>
		/// Removes from OptSels every selection whose Code appears in none of the given sets. The
		/// match is case-sensitive. For example, with sets holding codes {a, b} and {c}, a list {a,
		/// c, d} becomes {a, c}.
		/// </summary>
		private void LimitOptSelList(ref ObservableCollection<OptSel> OptSels, List<OptSet> ostList)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(LimitOptSelList)}", null);
			var list = new List<OptSel>();
			foreach (OptSel optSel in OptSels)
			{
				bool flag = false;
				foreach (OptSet optSet in ostList)
				{
					// The break leaves only the scan of the current set; the loop moves on to the
					// next set, and flag stays true once any match is found.
					using (var enumerator3 = optSet.OptSels.GetEnumerator())
					{
						while (enumerator3.MoveNext())
						{
							if (Operators.CompareString(enumerator3.Current.Code, optSel.Code, false) == 0)
							{
								flag = true;
								break;
							}
						}
					}
				}
				if (!flag)
				{
					list.Add(optSel);
				}
			}
			// Removals happen in a second pass because removing items from OptSels while the first
			// foreach is enumerating it would throw.
			foreach (OptSel item in list)
			{
				OptSels.Remove(item);
			}
		}

		/// <summary>
		/// Opens the batch dialog in Copy mode for the selected sets. On acceptance it reloads the
		/// tree and shows the completion message, without involving Revit.
		/// </summary>
		private void BatchCopyAddRemoveOption(List<OptSet> ostList)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(BatchCopyAddRemoveOption)}", null);
			var batchAddEditOptSet = new GarbeRen.Common.Views.BatchAddEditOptSet(this.lspecFile, ostList, GarbeRen.Common.Views.BatchOptionType.Copy, true, false);
			bool? flag = batchAddEditOptSet.ShowDialog();
			bool? flag2 = flag.GetValueOrDefault() == true ? new bool?(flag.GetValueOrDefault()) : default;
			if (flag2.GetValueOrDefault())
			{
				ReloadOptSets();
				batchAddEditOptSet.ShowCompletionMessage(false);
			}
		}

		/// <summary>
		/// Opens the batch dialog in Edit mode. It writes each accepted change to the spec file and
		/// collects the sets whose Code, Name or Description changed, then asks Revit to rename all
		/// of them in one request.
		/// </summary>
		private void BatchEditAddRemoveOption(List<OptSet> ostList)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(BatchEditAddRemoveOption)}", null);
			var batchAddEditOptSet = new GarbeRen.Common.Views.BatchAddEditOptSet(this.lspecFile, ostList, GarbeRen.Common.Views.BatchOptionType.Edit, true, false);
			bool? flag = batchAddEditOptSet.ShowDialog();
			bool? flag2 = flag.GetValueOrDefault() == true ? new bool?(flag.GetValueOrDefault()) : default;
			if (flag2.GetValueOrDefault())
			{
				WaitingForRevit = true;
				m_Handler.dpEditOptions = this;
				m_Handler.request = EditOptionsPanelRequest.RenameOptionSets;
				// The dialog itself goes to the handler, presumably so the completion message can
				// be shown once Revit has run.
				m_Handler.dgBatchAddEditOptSet = batchAddEditOptSet;
				foreach (OptSet selOptSet in ostList)
				{
					// Matching against ProceededSelOptSets is by exact, case-sensitive Code.
					// Selected sets that the dialog did not process are skipped.
					List<OptSet> list = (from x in batchAddEditOptSet.ProceededSelOptSets
					where Operators.CompareString(x.Code, selOptSet.Code, false) == 0
					select x).ToList<OptSet>();
					if (!list.Any())
					{
						continue;
					}
					OptSet newOptSet = batchAddEditOptSet.GetNewOptSet(selOptSet);
					// IsRenameOptionSet saves the change to the spec file as a side effect, so
					// each processed set is saved here whether or not it is queued for a rename.
					if (newOptSet != null && IsRenameOptionSet(selOptSet, newOptSet))
					{
						// The old and new sets are appended at the same position, so index i in
						// OldOptSets pairs with index i in NewOptSets. This method only appends to
						// these lists and does not clear them.
						m_Handler.OldOptSets.Add(selOptSet);
						m_Handler.NewOptSets.Add(newOptSet);
					}
				}
				// With at least one rename the handler takes over and WaitingForRevit stays true.
				// Otherwise the wait flag is cleared here and the completion message shows at
				// once.
				if (m_Handler.OldOptSets.Any())
				{
					m_ExEvent.Raise();
					return;
				}
				WaitingForRevit = false;
				batchAddEditOptSet.ShowCompletionMessage(true);
			}
		}

		/// <summary>
		/// Saves the edited set to the spec file, reloads the tree and reports whether Code, Name
		/// or Description changed. A failure is logged as a warning and counts as no change.
		/// </summary>
		private bool IsRenameOptionSet(OptSet oldOptSet, OptSet newOptSet)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(IsRenameOptionSet)}", null);
			try
			{
				GarbeRenXml.EditOptSet(this.lspecFile, oldOptSet, newOptSet);
				ReloadOptSets();
				// Each comparison is case-sensitive, so a name changing from "A" to "a" returns
				// true. Changes to fields other than these three return false even though they
				// were saved.
				if (Operators.CompareString(oldOptSet.Code, newOptSet.Code, false) != 0 || Operators.CompareString(oldOptSet.Name, newOptSet.Name, false) != 0 || Operators.CompareString(oldOptSet.Description, newOptSet.Description, false) != 0)
				{
					return true;
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				Exception ex2 = ex;
				Logger.LogWarning(ex2);
				ProjectData.ClearProjectError();
			}
			// Reached when nothing relevant changed, and also when the save or reload threw.
			return false;
		}

		/// <summary>
		/// This saves the edit to the spec file and then asks Revit to rename the set in the open
		/// project. Revit is asked only when Code, Name or Description differs. A failure is logged
		/// and shown to the user.
		/// </summary>
		private void RenameOptionSet(OptSet oldOptSet, OptSet newOptSet)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(RenameOptionSet)}", null);
			try
			{
				GarbeRenXml.EditOptSet(this.lspecFile, oldOptSet, newOptSet);
				ReloadOptSets();
				// Case-sensitive comparison, as in IsRenameOptionSet. When only other fields such
				// as ForMaterials changed, the save and reload above still happen, but Revit is
				// not contacted.
				if (Operators.CompareString(oldOptSet.Code, newOptSet.Code, false) != 0 || Operators.CompareString(oldOptSet.Name, newOptSet.Name, false) != 0 || Operators.CompareString(oldOptSet.Description, newOptSet.Description, false) != 0)
				{
					WaitingForRevit = true;
					m_Handler.dpEditOptions = this;
					m_Handler.request = EditOptionsPanelRequest.RenameOptionSet;
					// Unlike the batch path, a single pair is passed through OldOptSet and
					// NewOptSet rather than through the lists.
					m_Handler.OldOptSet = oldOptSet;
					m_Handler.NewOptSet = newOptSet;
					m_ExEvent.Raise();
				}
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				Exception ex2 = ex;
				Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("editing option set");
				Logger.LogError("RenameOptionSet", ex2);
				ProjectData.ClearProjectError();
			}
		}

		/// <summary>
		/// Each read of a command property builds a new RelayCommand that wraps the Execute and
		/// CanExecute methods.
		/// </summary>
		public System.Windows.Input.ICommand AddOptGroupCommand => 
			new RelayCommand(this.AddOptGroupCommand_Execute, this.AddOptGroupCommand_CanExecute);

		private bool AddOptGroupCommand_CanExecute(object obj)
		{
			return true;
		}

		private void AddOptGroupCommand_Execute(object obj)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(AddOptGroupCommand_Execute)}", null);
			EditOptionTools.AddOptGroup(this.lspecFile, true);
			RefreshAll();
		}

		public System.Windows.Input.ICommand AddOptSelCommand => 
			new RelayCommand(this.AddOptSelCommand_Execute, this.AddOptSelCommand_CanExecute);

		/// <summary>
		/// Adding a selection needs at least one option group to exist.
		/// </summary>
		private bool AddOptSelCommand_CanExecute(object obj)
		{
			if (this.OptGroups.Count > 0)
			{
				return true;
			}
			return false;
		}

		/// <summary>
		/// The target group is the clicked group or the parent of the clicked selection. For any
		/// other parameter, null is passed to AddOptSel.
		/// </summary>
		private void AddOptSelCommand_Execute(object obj)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(AddOptSelCommand_Execute)}", null);
			OptGroup optGroup = null;
			if (obj is OptGroup)
			{
				optGroup = (OptGroup)obj;
			}
			else if (obj is OptSel)
			{
				optGroup = ((OptSel)obj).OptGroup;
			}
			EditOptionTools.AddOptSel(optGroup, this.lspecFile, true);
			RefreshAll();
		}

		public System.Windows.Input.ICommand EditOptCommand => 
			new RelayCommand(this.EditOptCommand_Execute, this.EditOptCommand_CanExecute);

		/// <summary>
		/// Linked groups and selections cannot be edited, and any other type is rejected.
		/// </summary>
		private bool EditOptCommand_CanExecute(object obj)
		{
			if (obj is OptGroup)
			{
				if (((OptGroup)obj).IsLinked)
				{
					return false;
				}
				return true;
			}
			else if (obj is OptSel)
			{
				if (((OptSel)obj).IsLinked)
				{
					return false;
				}
				return true;
			}
			return false;
		}

		private void EditOptCommand_Execute(object obj)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(EditOptCommand_Execute)}", null);
			EditOpt(RuntimeHelpers.GetObjectValue(obj));
		}

		public System.Windows.Input.ICommand CopyOptCommand => 
			new RelayCommand(this.CopyOptCommand_Execute, this.CopyOptCommand_CanExecute);

		private bool CopyOptCommand_CanExecute(object obj)
		{
			if (obj is OptGroup || obj is OptSel)
			{
				return true;
			}
			return false;
		}

		/// <summary>
		/// Copies the group or selection in the spec file and refreshes, even for a parameter of
		/// another type.
		/// </summary>
		private void CopyOptCommand_Execute(object obj)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(CopyOptCommand_Execute)}", null);
			if (obj is OptGroup)
			{
				EditOptionTools.CopyOptGroup((OptGroup)obj, this.lspecFile, true);
			}
			else if (obj is OptSel)
			{
				EditOptionTools.CopyOptSel((OptSel)obj, this.lspecFile, true);
			}
			RefreshAll();
		}

		public System.Windows.Input.ICommand DeleteOptCommand => 
			new RelayCommand(this.DeleteOptCommand_Execute, this.DeleteOptCommand_CanExecute);

		/// <summary>
		/// Default selections cannot be deleted as well as linked ones, while groups are blocked
		/// only when they are linked.
		/// </summary>
		private bool DeleteOptCommand_CanExecute(object obj)
		{
			if (obj is OptGroup)
			{
				if (((OptGroup)obj).IsLinked)
				{
					return false;
				}
				return true;
			}
			else if (obj is OptSel)
			{
				if (((OptSel)obj).IsLinked || ((OptSel)obj).IsDefault)
				{
					return false;
				}
				return true;
			}
			return false;
		}

		private void DeleteOptCommand_Execute(object obj)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(DeleteOptCommand_Execute)}", null);
			DelOpt(RuntimeHelpers.GetObjectValue(obj));
		}

		public System.Windows.Input.ICommand ImportOptCommand => 
			new RelayCommand(this.ImportOptCommand_Execute, this.ImportOptCommand_CanExecute);

		private bool ImportOptCommand_CanExecute(object obj)
		{
			return true;
		}

		private void ImportOptCommand_Execute(object obj)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(ImportOptCommand_Execute)}", null);
			// The false last argument differs from the true that the option-set dialogs pass, and
			// the resulting list is what ImportOpt receives.
			var argOptGrps = GarbeRenXml.GetOptGroups(this.lspecFile, null, null, false).ToList();
			EditOptionTools.ImportOpt(argOptGrps, this.lspecFile);
			RefreshAll();
		}

		public System.Windows.Input.ICommand EditLinksCommand => 
			new RelayCommand(this.EditLinksCommand_Execute, this.EditLinksCommand_CanExecute);

		private bool EditLinksCommand_CanExecute(object obj)
		{
			return true;
		}

		/// <summary>
		/// Opens the option-links dialog after loading its links from the spec file. The panel
		/// refreshes after it closes, whatever the dialog's result.
		/// </summary>
		private void EditLinksCommand_Execute(object obj)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(EditLinksCommand_Execute)}", null);
			var optionLinks = new OptionLinks();
			optionLinks.lspecFile = this.lspecFile;
			optionLinks.RefreshOptionLinks();
			optionLinks.ShowDialog();
			RefreshAll();
		}

		public System.Windows.Input.ICommand ReloadCommand => 
			new RelayCommand(this.ReloadCommand_Execute, this.ReloadCommand_CanExecute);

		private bool ReloadCommand_CanExecute(object obj)
		{
			return true;
		}

		private void ReloadCommand_Execute(object obj)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(ReloadCommand_Execute)}", null);
			RefreshAll();
		}

		public System.Windows.Input.ICommand FindAndReplaceCommand => 
			new RelayCommand(this.FindAndReplaceCommand_Execute, this.FindAndReplaceCommand_CanExecute);

		private bool FindAndReplaceCommand_CanExecute(object obj)
		{
			return true;
		}

		private void FindAndReplaceCommand_Execute(object obj)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(FindAndReplaceCommand_Execute)}", null);
			FindAndReplace();
		}

		public System.Windows.Input.ICommand AddOptPackageGroupCommand => 
			new RelayCommand(this.AddOptPackageGroupCommand_Execute, this.AddOptPackageGroupCommand_CanExecute);

		private bool AddOptPackageGroupCommand_CanExecute(object obj)
		{
			return true;
		}

		private void AddOptPackageGroupCommand_Execute(object obj)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(AddOptPackageGroupCommand_Execute)}", null);
			EditOptionTools.AddOptPackageGroup(this.lspecFile);
			RefreshAll();
		}

		public System.Windows.Input.ICommand AddOptPackageCommand => 
			new RelayCommand(this.AddOptPackageCommand_Execute, this.AddOptPackageCommand_CanExecute);

		private bool AddOptPackageCommand_CanExecute(object obj)
		{
			if (this.OptPackageGroups.Count > 0)
			{
				return true;
			}
			return false;
		}

		private void AddOptPackageCommand_Execute(object obj)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(AddOptPackageCommand_Execute)}", null);
			// Same target resolution as AddOptSelCommand_Execute, here using the package's
			// OptPackageGroup.
			OptPackageGroup optPackageGroup = null;
			if (obj is OptPackageGroup)
			{
				optPackageGroup = (OptPackageGroup)obj;
			}
			else if (obj is OptPackage)
			{
				optPackageGroup = ((OptPackage)obj).OptPackageGroup;
			}
			EditOptionTools.AddOptPackage(optPackageGroup, this.lspecFile);
			RefreshAll();
		}

		public System.Windows.Input.ICommand EditPackageCommand => 
			new RelayCommand(this.EditPackageCommand_Execute, this.EditPackageCommand_CanExecute);

		private bool EditPackageCommand_CanExecute(object obj)
		{
			return obj is OptPackageGroup || obj is OptPackage;
		}

		private void EditPackageCommand_Execute(object obj)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(EditPackageCommand_Execute)}", null);
			EditPackage(RuntimeHelpers.GetObjectValue(obj));
		}

		public System.Windows.Input.ICommand CopyPackageCommand => 
			new RelayCommand(this.CopyPackageCommand_Execute, this.CopyPackageCommand_CanExecute);

		private bool CopyPackageCommand_CanExecute(object obj)
		{
			return obj is OptPackageGroup || obj is OptPackage;
		}

		private void CopyPackageCommand_Execute(object obj)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(CopyPackageCommand_Execute)}", null);
			if (obj is OptPackageGroup)
			{
				EditOptionTools.CopyOptPackageGroup((OptPackageGroup)obj, this.lspecFile);
			}
			else if (obj is OptPackage)
			{
				EditOptionTools.CopyOptPackage((OptPackage)obj, this.lspecFile);
			}
			RefreshAll();
		}

		public System.Windows.Input.ICommand DeletePackageCommand => 
			new RelayCommand(this.DeletePackageCommand_Execute, this.DeletePackageCommand_CanExecute);

		private bool DeletePackageCommand_CanExecute(object obj)
		{
			return obj is OptPackageGroup || obj is OptPackage;
		}

		private void DeletePackageCommand_Execute(object obj)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(DeletePackageCommand_Execute)}", null);
			DelPackage(RuntimeHelpers.GetObjectValue(obj));
		}

		public System.Windows.Input.ICommand BatchCopyAddOptionCommand => 
			new RelayCommand(this.BatchCopyAddOptionCommand_Execute, this.BatchCopyAddOptionCommand_CanExecute);

		/// <summary>
		/// Enabled when any set in the flat OptSets list has IsSelected set. The delete, copy and
		/// edit-selected commands check OptSetsGrouped instead.
		/// </summary>
		private bool BatchCopyAddOptionCommand_CanExecute(object obj)
		{
			var enumerable = from ost in this.OptSets
			where ost.IsSelected
			select ost;
			if (enumerable.Count<OptSet>() > 0)
			{
				return true;
			}
			return false;
		}

		private void BatchCopyAddOptionCommand_Execute(object obj)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(BatchCopyAddOptionCommand_Execute)}", null);
			try
			{
				// The batch commands take their sets from the flat OptSets list, so the order
				// follows that list.
				var argOstList = (from ost in this.OptSets
				where ost.IsSelected
				select ost).ToList<OptSet>();
				this.BatchCopyAddRemoveOption(argOstList);
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				Exception ex2 = ex;
				Logger.LogWarning(ex2);
				ProjectData.ClearProjectError();
			}
		}

		public System.Windows.Input.ICommand BatchEditAddOptionCommand => 
			new RelayCommand(this.BatchEditAddOptionCommand_Execute, this.BatchEditAddOptionCommand_CanExecute);

		private bool BatchEditAddOptionCommand_CanExecute(object obj)
		{
			var enumerable = from ost in this.OptSets
			where ost.IsSelected
			select ost;
			if (enumerable.Count<OptSet>() > 0)
			{
				return true;
			}
			return false;
		}

		private void BatchEditAddOptionCommand_Execute(object obj)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(BatchEditAddOptionCommand_Execute)}", null);
			try
			{
				var argOstList = (from ost in this.OptSets
				where ost.IsSelected
				select ost).ToList<OptSet>();
				this.BatchEditAddRemoveOption(argOstList);
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				Exception ex2 = ex;
				Logger.LogWarning(ex2);
				ProjectData.ClearProjectError();
			}
		}

		public System.Windows.Input.ICommand AddOptSetCommand => 
			new RelayCommand(this.AddOptSetCommand_Execute, this.AddOptSetCommand_CanExecute);

		private bool AddOptSetCommand_CanExecute(object obj)
		{
			return true;
		}

		private void AddOptSetCommand_Execute(object obj)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(AddOptSetCommand_Execute)}", null);
			AddOptSet();
		}

		/// <summary>
		/// The parameter must be an OptSet. The lambda casts it directly, and only
		/// EditOptSetCommand_CanExecute checks the type.
		/// </summary>
		public System.Windows.Input.ICommand EditOptSetCommand => 
			new RelayCommand(a0 => EditOptSetCommand_Execute((OptSet)a0), this.EditOptSetCommand_CanExecute);

		private bool EditOptSetCommand_CanExecute(object obj)
		{
			if (obj is OptSet)
			{
				return true;
			}
			return false;
		}

		private void EditOptSetCommand_Execute(OptSet ost)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(EditOptSetCommand_Execute)}", null);
			EditOptSet(ost);
		}

		public System.Windows.Input.ICommand CopyOptSetCommand => 
			new RelayCommand(a0 => CopyOptSetCommand_Execute((OptSet)a0), this.CopyOptSetCommand_CanExecute);

		private bool CopyOptSetCommand_CanExecute(object obj)
		{
			if (obj is OptSet)
			{
				return true;
			}
			return false;
		}

		private void CopyOptSetCommand_Execute(OptSet ost)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(CopyOptSetCommand_Execute)}", null);
			CopyOptSet(ost);
		}

		public System.Windows.Input.ICommand DeleteOptSetCommand => 
			new RelayCommand(a0 => DeleteOptSetCommand_Execute((OptSet)a0), this.DeleteOptSetCommand_CanExecute);

		private bool DeleteOptSetCommand_CanExecute(object obj)
		{
			if (obj is OptSet)
			{
				return true;
			}
			return false;
		}

		private void DeleteOptSetCommand_Execute(OptSet ost)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(DeleteOptSetCommand_Execute)}", null);
			DelOptSet(ost);
		}

		public System.Windows.Input.ICommand DeleteOptSetsCommand => 
			new RelayCommand(this.DeleteOptSetsCommand_Execute, this.DeleteOptSetsCommand_CanExecute);

		/// <summary>
		/// Counts the selected sets in the grouped tree, so it needs OptSetsGrouped to be non-null;
		/// the constructor ensures this.
		/// </summary>
		private bool DeleteOptSetsCommand_CanExecute(object obj)
		{
			if (this.OptSetsGrouped.GetSelectedOptSets().Count < 1)
			{
				return false;
			}
			return true;
		}

		private void DeleteOptSetsCommand_Execute(object obj)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(DeleteOptSetsCommand_Execute)}", null);
			// Deletes all selected sets in one DelOptSets call and then reloads. Unlike DelOptSet,
			// there is no try/catch here.
			if (System.Windows.MessageBox.Show("Delete Option Set(s)?", "", System.Windows.MessageBoxButton.YesNo, System.Windows.MessageBoxImage.Question) == System.Windows.MessageBoxResult.Yes)
			{
				var selectedOptSets = this.OptSetsGrouped.GetSelectedOptSets();
				GarbeRenXml.DelOptSets(this.lspecFile, selectedOptSets);
				ReloadOptSets();
			}
		}

		public System.Windows.Input.ICommand CopyOptSetsCommand => 
			new RelayCommand(this.CopyOptSetsCommand_Execute, this.CopyOptSetsCommand_CanExecute);

		private bool CopyOptSetsCommand_CanExecute(object obj)
		{
			if (this.OptSetsGrouped.GetSelectedOptSets().Count < 1)
			{
				return false;
			}
			return true;
		}

		private void CopyOptSetsCommand_Execute(object obj)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(CopyOptSetsCommand_Execute)}", null);
			try
			{
				var selectedOptSets = this.OptSetsGrouped.GetSelectedOptSets();
				var copyOptSet = new GarbeRen.Common.Views.CopyOptSet(this.lspecFile, selectedOptSets);
				bool? flag = copyOptSet.ShowDialog();
				bool? flag2 = flag.GetValueOrDefault() == true ? new bool?(flag.GetValueOrDefault()) : default;
				if (flag2.GetValueOrDefault())
				{
					ReloadOptSets();
				}
				copyOptSet.DataContext = null;
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				Exception ex2 = ex;
				Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("copying option set");
				Logger.LogError("CopyOptSetsCommand_Execute", ex2);
				ProjectData.ClearProjectError();
			}
		}

		public System.Windows.Input.ICommand AddOptSetGroupCommand => 
			new RelayCommand(this.AddOptSetGroupCommand_Execute, this.AddOptSetGroupCommand_CanExecute);

		/// <summary>
		/// A new grouping level is allowed only while there are fewer levels than option groups.
		/// This also keeps the index used in the Execute method in range.
		/// </summary>
		private bool AddOptSetGroupCommand_CanExecute(object obj)
		{
			if (this.OptGroups.Count < 1)
			{
				return false;
			}
			if (this.OptSetGroups.Count >= this.OptGroups.Count)
			{
				return false;
			}
			return true;
		}

		private void AddOptSetGroupCommand_Execute(object obj)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(AddOptSetGroupCommand_Execute)}", null);
			var optGroup = new OptGroup(false);
			try
			{
				// The new level takes the name of the option group at the next position. For
				// example, with groups A, B, C and one existing level, it is named B. If this
				// throws, the warning is logged and the level is still added with its default
				// name.
				optGroup.Name = this.OptGroups[this.OptSetGroups.Count].Name;
			}
			catch (Exception ex)
			{
				ProjectData.SetProjectError(ex);
				Exception ex2 = ex;
				Logger.LogWarning(ex2);
				ProjectData.ClearProjectError();
			}
			this.OptSetGroups.Add(optGroup);
		}

		public System.Windows.Input.ICommand RemoveOptSetGroupCommand => 
			new RelayCommand(this.RemoveOptSetGroupCommand_Execute, this.RemoveOptSetGroupCommand_CanExecute);

		private bool RemoveOptSetGroupCommand_CanExecute(object obj)
		{
			if (this.OptSetGroups.Count > 0)
			{
				return true;
			}
			return false;
		}

		private void RemoveOptSetGroupCommand_Execute(object obj)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(RemoveOptSetGroupCommand_Execute)}", null);
			// Removes the last level added and rebuilds the tree, so the grouping drops one level.
			if (this.OptSetGroups.Count > 0)
			{
				this.OptSetGroups.RemoveAt(this.OptSetGroups.Count - 1);
				ReloadOptSets();
			}
		}

		public System.Windows.Input.ICommand OptSetGroupClickCommand => 
			new RelayCommand(a0 => OptSetGroupClickCommand_Execute((OptSetGroup)a0), this.OptSetGroupClickCommand_CanExecute);

		private bool OptSetGroupClickCommand_CanExecute(object obj)
		{
			return true;
		}

		/// <summary>
		/// Copies the group node's current IsSelected state onto every set beneath it.
		/// </summary>
		private void OptSetGroupClickCommand_Execute(OptSetGroup osg)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(OptSetGroupClickCommand_Execute)}", null);
			if (osg.IsSelected)
			{
				osg.SelAllSets(true);
				return;
			}
			osg.SelAllSets(false);
		}

		/// <summary>
		/// Neither lambda uses its parameter; the command checks every set in OptSetsGrouped.
		/// </summary>
		public System.Windows.Input.ICommand CheckAllCommand => 
			new RelayCommand(a0 => CheckAllCommand_Execute(), a0 => CheckAllCommand_CanExecute());


		private bool CheckAllCommand_CanExecute()
		{
			return true;
		}

		private void CheckAllCommand_Execute()
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(CheckAllCommand_Execute)}", null);
			this.OptSetsGrouped.SelAllSets(true);
		}

		public System.Windows.Input.ICommand UncheckAllCommand => 
			new RelayCommand(a0 => UncheckAllCommand_Execute(), a0 => UncheckAllCommand_CanExecute());


		private bool UncheckAllCommand_CanExecute()
		{
			return true;
		}

		private void UncheckAllCommand_Execute()
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(UncheckAllCommand_Execute)}", null);
			this.OptSetsGrouped.SelAllSets(false);
		}

		public System.Windows.Input.ICommand ExpandAllCommand => 
			new RelayCommand(a0 => ExpandAllCommand_Execute(), a0 => ExpandAllCommand_CanExecute());


		private bool ExpandAllCommand_CanExecute()
		{
			return true;
		}

		/// <summary>
		/// Expands every node of the option-set tree; CollapseAllCommand calls the same method with
		/// false.
		/// </summary>
		private void ExpandAllCommand_Execute()
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(ExpandAllCommand_Execute)}", null);
			this.OptSetsGrouped.ExpandAllSets(true);
		}

		public System.Windows.Input.ICommand CollapseAllCommand => 
			new RelayCommand(a0 => CollapseAllCommand_Execute(), a0 => CollapseAllCommand_CanExecute());


		private bool CollapseAllCommand_CanExecute()
		{
			return true;
		}

		private void CollapseAllCommand_Execute()
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(CollapseAllCommand_Execute)}", null);
			this.OptSetsGrouped.ExpandAllSets(false);
		}

		public System.Windows.Input.ICommand AddOptSetWizardCommand => 
			new RelayCommand(this.AddOptSetWizardCommand_Execute, this.AddOptSetWizardCommand_CanExecute);

		private bool AddOptSetWizardCommand_CanExecute(object obj)
		{
			return true;
		}

		private void AddOptSetWizardCommand_Execute(object obj)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(AddOptSetWizardCommand_Execute)}", null);
			OptSetWizard();
		}

		public System.Windows.Input.ICommand ValidateOptionSetCommand => 
			new RelayCommand(a0 => ValidateOptionSet_Execute((OptSet)a0), this.ValidateOptionSet_CanExecute);

		private bool ValidateOptionSet_CanExecute(object obj)
		{
			return true;
		}

		/// <summary>
		/// Opens the validation browser on the spec file and reloads the tree only when it returns
		/// true. The ost parameter is not read.
		/// </summary>
		private void ValidateOptionSet_Execute(OptSet ost)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(ValidateOptionSet_Execute)}", null);
			try
			{
				var selectedOptSets = this.OptSetsGrouped.GetSelectedOptSets();
				var validationBrowser = new GarbeRen.Common.Views.ValidationBrowser(this.lspecFile);
				bool? flag = validationBrowser.ShowDialog();
				bool? flag2 = flag.GetValueOrDefault() == true ? new bool?(flag.GetValueOrDefault()) : default;
				if (flag2.GetValueOrDefault())
				{
					ReloadOptSets();
				}
				validationBrowser.DataContext = null;
			}
			catch (System.IO.DirectoryNotFoundException ex)
			{
				ProjectData.SetProjectError(ex);
				var ex2 = ex;
				System.Windows.MessageBox.Show(ex2.Message, "Directory Not Found", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Hand);
				Logger.LogWarning(ex2);
				ProjectData.ClearProjectError();
			}
			catch (Exception ex3)
			{
				ProjectData.SetProjectError(ex3);
				Exception ex4 = ex3;
				Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("validating option set");
				Logger.LogError("ValidateOptionSet_Execute", ex4);
				ProjectData.ClearProjectError();
			}
		}

		public System.Windows.Input.ICommand ImportOptSetCommand => 
			new RelayCommand(this.ImportOptSetCommand_Execute, this.ImportOptSetCommand_CanExecute);

		private bool ImportOptSetCommand_CanExecute(object obj)
		{
			return true;
		}

		private void ImportOptSetCommand_Execute(object obj)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(ImportOptSetCommand_Execute)}", null);
			EditOptionTools.ImportOptSet(this.lspecFile);
			RefreshAll();
		}

		public System.Windows.Input.ICommand AddMultipleOptSetCommand => 
				new RelayCommand(this.AddMultipleOptSetCommand_Execute, this.AddMultipleOptSetCommand_CanExecute);

		private bool AddMultipleOptSetCommand_CanExecute(object obj)
		{
			return true;
		}

		/// <summary>
		/// A null argument leaves the bulk dialog with no existing sets. The reload here runs
		/// before any save request raised inside the dialog's flow has been processed by Revit.
		/// </summary>
		private void AddMultipleOptSetCommand_Execute(object ost)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(AddMultipleOptSetCommand_Execute)}", null);
			OpenBulkOptionSetDialog();
			ReloadOptSets();
		}

		public System.Windows.Input.ICommand EditSelectedOptSetCommand => 
				new RelayCommand(this.EditSelectedOptSetCommand_Execute, this.EditSelectedOptSetCommand_CanExecute);

		private bool EditSelectedOptSetCommand_CanExecute(object obj)
		{
			if (this.OptSetsGrouped.GetSelectedOptSets().Count < 1)
			{
				return false;
			}
			return true;
		}

		private void EditSelectedOptSetCommand_Execute(object obj)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(EditSelectedOptSetCommand_Execute)}", null);
			// Copies the currently selected sets from the grouped tree into a new collection for
			// the bulk dialog.
			var editOptSets = new ObservableCollection<OptSet>(this.OptSetsGrouped.GetSelectedOptSets());
			OpenBulkOptionSetDialog(editOptSets);
			ReloadOptSets();
		}

		public System.Windows.Input.ICommand EditAllOptSetCommand => 
				new RelayCommand(this.EditAllOptSetCommand_Execute, this.EditAllOptSetCommand_CanExecute);

		private bool EditAllOptSetCommand_CanExecute(object obj)
		{
			return true;
		}

		private void EditAllOptSetCommand_Execute(object obj)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(EditAllOptSetCommand_Execute)}", null);
			// Reads every set fresh from the spec file instead of using the OptSets property.
			var editOptSets = new ObservableCollection<OptSet>(GarbeRenXml.GetOptSets(this.lspecFile));
			OpenBulkOptionSetDialog(editOptSets);
			ReloadOptSets();
		}

		public System.Windows.Input.ICommand SyncPipelineOptsCommand => 
			new RelayCommand(this.SyncPipelineOptsCommand_Execute, this.SyncPipelineOptsCommand_CanExecute);

		/// <summary>
		/// Enabled only while IsPipelineEnabled is true.
		/// </summary>
		private bool SyncPipelineOptsCommand_CanExecute(object obj)
		{
			return this.IsPipelineEnabled;
		}

		/// <summary>
		/// Unlike the other Revit requests, this one does not set WaitingForRevit before raising.
		/// </summary>
		private void SyncPipelineOptsCommand_Execute(object obj)
		{
			Logger.LogDebug($"{nameof(EditOptionsPanel)}.{nameof(SyncPipelineOptsCommand_Execute)}", null);
			m_Handler.dpEditOptions = this;
			m_Handler.request = EditOptionsPanelRequest.SyncPipelineOpts;
			m_ExEvent.Raise();
		}

		/// <summary>
		/// Loads the markup first, then replaces the null defaults of the collection properties
		/// with empty instances. Several CanExecute methods read .Count on OptGroups, OptSetGroups
		/// and OptPackageGroups, or call into OptSetsGrouped.
		/// </summary>
		public EditOptionsPanel()
		{
			this.InitializeComponent();
			this.OptGroups = new ObservableCollection<OptGroup>();
			this.OptSetGroups = new ObservableCollection<OptGroup>();
			this.OptSetsGrouped = new OptSetGroup();
			this.OptSets = new ObservableCollection<OptSet>();
			this.OptPackageGroups = new ObservableCollection<OptPackageGroup>();
			// The QC view model is created with a null argument and is not set up any further in
			// this class.
			this.QcViewModel = new GarbeRen.Revit.QcOptionSets.ViewModels.QcOptionSetsViewModel(null);
			this.IsPipelineEnabled = false;
			// Setting DataContext last means bindings first resolve after all properties above
			// have been assigned.
			this.DataContext = this;
		}

        #region Designer Compiled Code

        /// <summary>
        /// Backing field for tvOptions, set by Connect when the markup is loaded.
        /// </summary>
        [global::Microsoft.VisualBasic.CompilerServices.DesignerGenerated()]
		private System.Windows.Controls.TreeView _tvOptions;

		[global::Microsoft.VisualBasic.CompilerServices.DesignerGenerated()]
		internal virtual System.Windows.Controls.TreeView tvOptions
		{
			// Synchronized makes each accessor lock on this instance while it runs; the same holds
			// for the other two tree properties.
			[MethodImpl(MethodImplOptions.Synchronized)]
			get
			{
				return this._tvOptions;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				this._tvOptions = value;
			}
		}

		[global::Microsoft.VisualBasic.CompilerServices.DesignerGenerated()]
		private System.Windows.Controls.TreeView _tvOptionPackages;

		[global::Microsoft.VisualBasic.CompilerServices.DesignerGenerated()]
		internal virtual System.Windows.Controls.TreeView tvOptionPackages
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			get
			{
				return this._tvOptionPackages;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				this._tvOptionPackages = value;
			}
		}

		[global::Microsoft.VisualBasic.CompilerServices.DesignerGenerated()]
		private System.Windows.Controls.TreeView _tvOptSets;

		[global::Microsoft.VisualBasic.CompilerServices.DesignerGenerated()]
		internal virtual System.Windows.Controls.TreeView tvOptSets
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			get
			{
				return this._tvOptSets;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			set
			{
				this._tvOptSets = value;
			}
		}

		/// <summary>
		/// Set once the markup has been loaded, so later calls to InitializeComponent return at
		/// once. Connect also sets it for any id it does not handle.
		/// </summary>
		private bool _contentLoaded;

		/// <summary>
		/// InitializeComponent
		/// </summary>
		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		[global::System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "10.0.7.0")]
		public void InitializeComponent()
		{
			if (_contentLoaded)
			{
				return;
			}
			_contentLoaded = true;
			System.Uri resourceLocater = new System.Uri("/GarbeRen.Revit;V27.1.0.0;component/views/editoptionspanel.xaml", System.UriKind.Relative);

#line 1 "..\..\..\Views\EditOptionsPanel.xaml"
			System.Windows.Application.LoadComponent(this, resourceLocater);

#line default
#line hidden
		}

		/// <summary>
		/// Builds a delegate bound to this instance for the handler method named by the markup.
		/// </summary>
		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		[global::System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "10.0.7.0")]
		[global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
		internal System.Delegate _CreateDelegate(System.Type delegateType, string handler)
		{
			return System.Delegate.CreateDelegate(delegateType, this, handler);
		}

		/// <summary>
		/// Called during markup loading once for each connected element id. It stores each tree
		/// view and attaches its double-click handler, and each handled id returns at once.
		/// </summary>
		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		[global::System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "10.0.7.0")]
		[global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
		public void Connect(int connectionId, object target)
		{
			// Id 1 is the options tree, id 3 is the package tree and id 6 is the option-set tree;
			// each gets its MouseDoubleClick handler.
			if (connectionId == 1)
			{
				this.tvOptions = ((System.Windows.Controls.TreeView)(target));

#line 333 "..\..\..\Views\EditOptionsPanel.xaml"
				this.tvOptions.MouseDoubleClick += new System.Windows.Input.MouseButtonEventHandler(this.tvOptions_MouseDoubleClick);

#line default
#line hidden
				return;
			}
			if (connectionId == 3)
			{
				this.tvOptionPackages = ((System.Windows.Controls.TreeView)(target));

#line 403 "..\..\..\Views\EditOptionsPanel.xaml"
				this.tvOptionPackages.MouseDoubleClick += new System.Windows.Input.MouseButtonEventHandler(this.tvOptionPackages_MouseDoubleClick);

#line default
#line hidden
				return;
			}
			if (connectionId == 6)
			{
				this.tvOptSets = ((System.Windows.Controls.TreeView)(target));

#line 550 "..\..\..\Views\EditOptionsPanel.xaml"
				this.tvOptSets.MouseDoubleClick += new System.Windows.Input.MouseButtonEventHandler(this.tvOptSets_MouseDoubleClick);

#line default
#line hidden
				return;
			}
			// Reached only for ids not handled above.
			this._contentLoaded = true;
		}

		/// <summary>
		/// Attaches events for elements created from styles or templates, which are connected by id
		/// as each item is built and not stored in fields.
		/// </summary>
		[global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
		[global::System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "10.0.7.0")]
		[global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Never)]
		void System.Windows.Markup.IStyleConnector.Connect(int connectionId, object target)
		{
			// The toggle in each options tree item sends both Checked and Unchecked to
			// tvOptions_Checked; id 4 does the same for the package tree.
			if (connectionId == 2)
			{

#line 367 "..\..\..\Views\EditOptionsPanel.xaml"
				((System.Windows.Controls.Primitives.ToggleButton)(target)).Checked += new System.Windows.RoutedEventHandler(this.tvOptions_Checked);

#line default
#line hidden

#line 368 "..\..\..\Views\EditOptionsPanel.xaml"
				((System.Windows.Controls.Primitives.ToggleButton)(target)).Unchecked += new System.Windows.RoutedEventHandler(this.tvOptions_Checked);

#line default
#line hidden
			}
			if (connectionId == 4)
			{

#line 437 "..\..\..\Views\EditOptionsPanel.xaml"
				((System.Windows.Controls.Primitives.ToggleButton)(target)).Checked += new System.Windows.RoutedEventHandler(this.tvOptionPackages_Checked);

#line default
#line hidden

#line 438 "..\..\..\Views\EditOptionsPanel.xaml"
				((System.Windows.Controls.Primitives.ToggleButton)(target)).Unchecked += new System.Windows.RoutedEventHandler(this.tvOptionPackages_Checked);

#line default
#line hidden
			}
			// A selection change on this selector rebuilds the option-set tree, and the event
			// arguments are ignored.
			if (connectionId == 5)
			{

#line 479 "..\..\..\Views\EditOptionsPanel.xaml"
				((System.Windows.Controls.Primitives.Selector)(target)).SelectionChanged += new System.Windows.Controls.SelectionChangedEventHandler((object a0, System.Windows.Controls.SelectionChangedEventArgs a1) => this.ReloadOptSets());

#line default
#line hidden
			}
		}

		#endregion
	}
}
