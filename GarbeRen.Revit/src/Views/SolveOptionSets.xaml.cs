/*
 * Drives a WPF dialog in which the user chooses which option sets of a Revit document to solve and
 * how to export the results, across four tabs: plain option sets (index 0), used references by
 * sheet and view (any other index, such as 1), key measures (index 2) and QC option sets (index
 * 3). The window is its own DataContext. Its dependency properties hold the option set trees,
 * sheet trees, filters, export flags and server-dispatch settings, and RelayCommand properties
 * back the buttons. Window_Loaded reads lspecFile to build the option set trees and the QC view
 * model, so that field has to be assigned before the window loads. OK closes with DialogResult
 * true once OkCommand_CanExecute finds a checked project file and a selection on the current tab;
 * several server-related CanExecute methods also reset flags on each requery.
 */
using GarbeRen.Common;
using GarbeRen.Common.Models;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using Autodesk.Revit.DB;
using GarbeRen.Revit.QcOptionSets.Services;
using GarbeRen.Revit.QcOptionSets.ViewModels;

namespace GarbeRen.Revit.Views
{
	public partial class SolveOptionSets : Window
	{
		/// <summary>
		/// Path passed to the selection tools, the QC view model, the XML helpers and PCONTools.
		/// Nothing in this class assigns it, so it must be set after construction and before
		/// Window_Loaded runs.
		/// </summary>
		public string lspecFile;
		/// <summary>
		/// The Revit document the dialog works on. It is read for the routine settings in the
		/// constructor, for used option sets in SelectUsed_Click and for the key measures lookup.
		/// </summary>
		public Autodesk.Revit.DB.Document doc;
		/// <summary>
		/// Re-entrancy guard shared by the two ShowAll callbacks and the two filter click handlers.
		/// While it is false, a change to ShowAllSourceViews or ShowAllOptSets only moves the
		/// header checkbox and is not pushed down to the individual filter items.
		/// </summary>
		private bool IsUserCheck = true;
        /// <summary>
        /// Set for the duration of optSetsTabChanged, so a nested SelectionChanged on the tab
        /// control is ignored until the first one finishes.
        /// </summary>
        private bool isTabChangeProcessing = false;
        /// <summary>
        /// Becomes true after the first successful key measures lookup, so PCONTools is called at
        /// most once per window. It stays false if the lookup throws, so the next visit to the tab
        /// tries again.
        /// </summary>
        private bool isInvokedDetermineOptionSetsToResolve = false;
		/// <summary>
		/// Text shown to the user. It is recomputed on each CancelCommand_CanExecute requery, where
		/// it is cleared and then refilled from the server checks.
		/// </summary>
		public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register(nameof(ErrorMessage), typeof(string), typeof(SolveOptionSets));
		public string ErrorMessage { get => (string)GetValue(ErrorMessageProperty); set => SetValue(ErrorMessageProperty, value); }
		public static readonly DependencyProperty ProjectSettingsProperty = DependencyProperty.Register(nameof(ProjectSettings), typeof(ProjectSettings), typeof(SolveOptionSets));
		public ProjectSettings ProjectSettings { get => (ProjectSettings)GetValue(ProjectSettingsProperty); set => SetValue(ProjectSettingsProperty, value); }
		/// <summary>
		/// Filled once in the constructor from SettingTools and not refreshed while the window is
		/// open.
		/// </summary>
		public static readonly DependencyProperty IsXrayInstalledProperty = DependencyProperty.Register(nameof(IsXrayInstalled), typeof(bool), typeof(SolveOptionSets));
		public bool IsXrayInstalled { get => (bool)GetValue(IsXrayInstalledProperty); set => SetValue(IsXrayInstalledProperty, value); }
		public static readonly DependencyProperty ExportFBXProperty = DependencyProperty.Register(nameof(ExportFBX), typeof(bool), typeof(SolveOptionSets));
		public bool ExportFBX { get => (bool)GetValue(ExportFBXProperty); set => SetValue(ExportFBXProperty, value); }
		public static readonly DependencyProperty ExportXrayProperty = DependencyProperty.Register(nameof(ExportXray), typeof(bool), typeof(SolveOptionSets));
		public bool ExportXray { get => (bool)GetValue(ExportXrayProperty); set => SetValue(ExportXrayProperty, value); }
		public static readonly DependencyProperty ExportIFCProperty = DependencyProperty.Register(nameof(ExportIFC), typeof(bool), typeof(SolveOptionSets));
		public bool ExportIFC { get => (bool)GetValue(ExportIFCProperty); set => SetValue(ExportIFCProperty, value); }
		public static readonly DependencyProperty ExportPDFProperty = DependencyProperty.Register(nameof(ExportPDF), typeof(bool), typeof(SolveOptionSets));
		public bool ExportPDF { get => (bool)GetValue(ExportPDFProperty); set => SetValue(ExportPDFProperty, value); }
		/// <summary>
		/// True only while the tab at index 3 (QC) is selected. optSetsTabChanged refreshes it on
		/// every tab switch.
		/// </summary>
		public static readonly DependencyProperty IsQCTabSelectedProperty = DependencyProperty.Register(nameof(IsQCTabSelected), typeof(bool), typeof(SolveOptionSets));
		public bool IsQCTabSelected { get => (bool)GetValue(IsQCTabSelectedProperty); set => SetValue(IsQCTabSelectedProperty, value); }
		public static readonly DependencyProperty MirrorProperty = DependencyProperty.Register(nameof(Mirror), typeof(bool), typeof(SolveOptionSets));
		public bool Mirror { get => (bool)GetValue(MirrorProperty); set => SetValue(MirrorProperty, value); }
		public static readonly DependencyProperty ExecuteRoutinesProperty = DependencyProperty.Register(nameof(ExecuteRoutines), typeof(bool), typeof(SolveOptionSets));
		public bool ExecuteRoutines { get => (bool)GetValue(ExecuteRoutinesProperty); set => SetValue(ExecuteRoutinesProperty, value); }
		/// <summary>
		/// Option groups read from lspecFile in Window_Loaded. The main, key measures and QC trees
		/// all share this one list, while each tree keeps its own collection of selected groups.
		/// </summary>
		public static readonly DependencyProperty OptGroupsProperty = DependencyProperty.Register(nameof(OptGroups), typeof(ObservableCollection<OptGroup>), typeof(SolveOptionSets));
		public ObservableCollection<OptGroup> OptGroups { get => (ObservableCollection<OptGroup>)GetValue(OptGroupsProperty); set => SetValue(OptGroupsProperty, value); }
		public static readonly DependencyProperty OptSetsProperty = DependencyProperty.Register(nameof(OptSets), typeof(ObservableCollection<OptSet>), typeof(SolveOptionSets));
		public ObservableCollection<OptSet> OptSets { get => (ObservableCollection<OptSet>)GetValue(OptSetsProperty); set => SetValue(OptSetsProperty, value); }
		public static readonly DependencyProperty OptSetsGroupedProperty = DependencyProperty.Register(nameof(OptSetsGrouped), typeof(OptSetGroup), typeof(SolveOptionSets));
		public OptSetGroup OptSetsGrouped { get => (OptSetGroup)GetValue(OptSetsGroupedProperty); set => SetValue(OptSetsGroupedProperty, value); }
		public static readonly DependencyProperty OptSetGroupsProperty = DependencyProperty.Register(nameof(OptSetGroups), typeof(ObservableCollection<OptGroup>), typeof(SolveOptionSets));
		public ObservableCollection<OptGroup> OptSetGroups { get => (ObservableCollection<OptGroup>)GetValue(OptSetGroupsProperty); set => SetValue(OptSetGroupsProperty, value); }
		/// <summary>
		/// Option sets shown on the key measures tab. The first visit to that tab preselects the
		/// entries returned by PCONTools, and OK needs one of them to be enabled and selected.
		/// </summary>
		public static readonly DependencyProperty keyMeasuresOptSetsProperty = DependencyProperty.Register(nameof(keyMeasuresOptSets), typeof(ObservableCollection<OptSet>), typeof(SolveOptionSets));
		public ObservableCollection<OptSet> keyMeasuresOptSets { get => (ObservableCollection<OptSet>)GetValue(keyMeasuresOptSetsProperty); set => SetValue(keyMeasuresOptSetsProperty, value); }
		public static readonly DependencyProperty keyMeasuresOptSetsGroupedProperty = DependencyProperty.Register(nameof(keyMeasuresOptSetsGrouped), typeof(OptSetGroup), typeof(SolveOptionSets));
		public OptSetGroup keyMeasuresOptSetsGrouped { get => (OptSetGroup)GetValue(keyMeasuresOptSetsGroupedProperty); set => SetValue(keyMeasuresOptSetsGroupedProperty, value); }
		public static readonly DependencyProperty keyMeasuresOptSetGroupsProperty = DependencyProperty.Register(nameof(keyMeasuresOptSetGroups), typeof(ObservableCollection<OptGroup>), typeof(SolveOptionSets));
		public ObservableCollection<OptGroup> keyMeasuresOptSetGroups { get => (ObservableCollection<OptGroup>)GetValue(keyMeasuresOptSetGroupsProperty); set => SetValue(keyMeasuresOptSetGroupsProperty, value); }
		public static readonly DependencyProperty QCViewModelProperty = DependencyProperty.Register(nameof(QCViewModel), typeof(SolveQcOptionSetsViewModel), typeof(SolveOptionSets));
		public SolveQcOptionSetsViewModel QCViewModel { get => (SolveQcOptionSetsViewModel)GetValue(QCViewModelProperty); set => SetValue(QCViewModelProperty, value); }
		/// <summary>
		/// Files the results can be saved to. OK stays disabled until at least one of them is
		/// checked.
		/// </summary>
		public static readonly DependencyProperty ProjectFilesProperty = DependencyProperty.Register(nameof(ProjectFiles), typeof(ObservableCollection<RevitProjectFile>), typeof(SolveOptionSets));
		public ObservableCollection<RevitProjectFile> ProjectFiles { get => (ObservableCollection<RevitProjectFile>)GetValue(ProjectFilesProperty); set => SetValue(ProjectFilesProperty, value); }
		/// <summary>
		/// Full sheet tree organised by sort group, subsort and sheet. SheetGroupsFiltered is a
		/// rebuilt copy of it that holds only the views passing both filters.
		/// </summary>
		public static readonly DependencyProperty SheetGroupsProperty = DependencyProperty.Register(nameof(SheetGroups), typeof(ObservableCollection<SheetSortGroup>), typeof(SolveOptionSets));
		public ObservableCollection<SheetSortGroup> SheetGroups { get => (ObservableCollection<SheetSortGroup>)GetValue(SheetGroupsProperty); set => SetValue(SheetGroupsProperty, value); }
		public static readonly DependencyProperty SheetGroupsFilteredProperty = DependencyProperty.Register(nameof(SheetGroupsFiltered), typeof(ObservableCollection<SheetSortGroup>), typeof(SolveOptionSets));
		public ObservableCollection<SheetSortGroup> SheetGroupsFiltered { get => (ObservableCollection<SheetSortGroup>)GetValue(SheetGroupsFilteredProperty); set => SetValue(SheetGroupsFilteredProperty, value); }
		public static readonly DependencyProperty SourceViewsFilterProperty = DependencyProperty.Register(nameof(SourceViewsFilter), typeof(ObservableCollection<ViewModel>), typeof(SolveOptionSets));
		public ObservableCollection<ViewModel> SourceViewsFilter { get => (ObservableCollection<ViewModel>)GetValue(SourceViewsFilterProperty); set => SetValue(SourceViewsFilterProperty, value); }
		/// <summary>
		/// Header checkbox for the source view filter. Its callback copies the value into each
		/// SourceViewsFilter item.
		/// </summary>
		public static readonly DependencyProperty ShowAllSourceViewsProperty = DependencyProperty.Register(nameof(ShowAllSourceViews), typeof(bool), typeof(SolveOptionSets), new FrameworkPropertyMetadata(new PropertyChangedCallback(OnShowAllSourceViewPropertyChanged)));
		public bool ShowAllSourceViews { get => (bool)GetValue(ShowAllSourceViewsProperty); set => SetValue(ShowAllSourceViewsProperty, value); }
		/// <summary>
		/// Runs whenever ShowAllSourceViews changes. With IsUserCheck true, it copies the value
		/// into every filter item and refilters the tree once, keeping IsUserCheck false meanwhile
		/// so nothing triggered during the fan-out re-enters this path. When code sets the property
		/// with IsUserCheck false, as UsedSourceView_Click does, the items are left alone.
		/// </summary>
		private static void OnShowAllSourceViewPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
		{
			var ctrl = (SolveOptionSets)d;
			if (ctrl.IsUserCheck)
			{
				ctrl.IsUserCheck = false;
				foreach (var x in ctrl.SourceViewsFilter)
				{
					x.IsChecked = ctrl.ShowAllSourceViews;
				}
				ctrl.UpdateFilteredUsedRefs();
				ctrl.IsUserCheck = true;
			}
		}
		/// <summary>
		/// Option sets offered as a filter on the used references tab. Only entries with IsSelected
		/// true let views with that code into SheetGroupsFiltered.
		/// </summary>
		public static readonly DependencyProperty UsedOptSetsFilterProperty = DependencyProperty.Register(nameof(UsedOptSetsFilter), typeof(ObservableCollection<OptSet>), typeof(SolveOptionSets));
		public ObservableCollection<OptSet> UsedOptSetsFilter { get => (ObservableCollection<OptSet>)GetValue(UsedOptSetsFilterProperty); set => SetValue(UsedOptSetsFilterProperty, value); }
		public static readonly DependencyProperty ShowAllOptSetsProperty = DependencyProperty.Register(nameof(ShowAllOptSets), typeof(bool), typeof(SolveOptionSets), new FrameworkPropertyMetadata(new PropertyChangedCallback(OnShowAllOptSetsPropertyChanged)));
		public bool ShowAllOptSets { get => (bool)GetValue(ShowAllOptSetsProperty); set => SetValue(ShowAllOptSetsProperty, value); }
		/// <summary>
		/// Same pattern as OnShowAllSourceViewPropertyChanged, applied to the option set filter. It
		/// copies ShowAllOptSets into IsSelected of each UsedOptSetsFilter entry, then rebuilds the
		/// filtered sheet tree once.
		/// </summary>
		private static void OnShowAllOptSetsPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
		{
			SolveOptionSets ctrl = (SolveOptionSets)d;
			if (ctrl.IsUserCheck)
			{
				ctrl.IsUserCheck = false;
				foreach (var x in ctrl.UsedOptSetsFilter)
				{
					x.IsSelected = ctrl.ShowAllOptSets;
				}
				ctrl.UpdateFilteredUsedRefs();
				ctrl.IsUserCheck = true;
			}
		}
		public static readonly DependencyProperty SolveOnServerProperty = DependencyProperty.Register(nameof(SolveOnServer), typeof(bool), typeof(SolveOptionSets));
		public bool SolveOnServer { get => (bool)GetValue(SolveOnServerProperty); set => SetValue(SolveOnServerProperty, value); }
		/// <summary>
		/// Treated as a directory path. The server commands, the QC blocking check and the
		/// authorization message all begin with Directory.Exists on it, so a missing folder
		/// disables server solving.
		/// </summary>
		public static readonly DependencyProperty DispatchQueueProperty = DependencyProperty.Register(nameof(DispatchQueue), typeof(string), typeof(SolveOptionSets));
		public string DispatchQueue { get => (string)GetValue(DispatchQueueProperty); set => SetValue(DispatchQueueProperty, value); }
		/// <summary>
		/// Priority sent with a server job. The High and Low Execute methods map the checkboxes
		/// onto it, and their CanExecute methods fall back to Normal.
		/// </summary>
		public static DependencyProperty JobPriorityProperty = DependencyProperty.Register(nameof(JobPriority), typeof(JobPriority), typeof(SolveOptionSets));
		public JobPriority JobPriority { get => (JobPriority)GetValue(JobPriorityProperty); set => SetValue(JobPriorityProperty, value); }
		/// <summary>
		/// PriorityHigh and PriorityLow are the two checkbox states. Each Execute method clears the
		/// other box, so at most one of them ends up checked.
		/// </summary>
		public static DependencyProperty PriorityHighProperty = DependencyProperty.Register(nameof(PriorityHigh), typeof(bool), typeof(SolveOptionSets));
		public bool PriorityHigh { get => (bool)GetValue(PriorityHighProperty); set => SetValue(PriorityHighProperty, value); }
		public static DependencyProperty PriorityLowProperty = DependencyProperty.Register(nameof(PriorityLow), typeof(bool), typeof(SolveOptionSets));
		public bool PriorityLow { get => (bool)GetValue(PriorityLowProperty); set => SetValue(PriorityLowProperty, value); }
		/// <summary>
		/// Whether the cloud model checkbox may be used. SolveOnServerCommand_CanExecute recomputes
		/// it on every requery, and the IsAuthorized setter can switch it on.
		/// </summary>
		public static readonly DependencyProperty IsCloudModelExportAvailableProperty = DependencyProperty.Register(nameof(IsCloudModelExportAvailable), typeof(bool), typeof(SolveOptionSets));
		public bool IsCloudModelExportAvailable { get => (bool)GetValue(IsCloudModelExportAvailableProperty); set => SetValue(IsCloudModelExportAvailableProperty, value); }
		public static readonly DependencyProperty CloudModelProperty = DependencyProperty.Register(nameof(CloudModel), typeof(bool), typeof(SolveOptionSets));
		public bool CloudModel { get => (bool)GetValue(CloudModelProperty); set => SetValue(CloudModelProperty, value); }
		public static readonly DependencyProperty IsAuthorizedProperty = DependencyProperty.Register(nameof(IsAuthorized), typeof(bool), typeof(SolveOptionSets));
		/// <summary>
		/// Setting this to true from code also enables cloud model export; setting it to false
		/// leaves IsCloudModelExportAvailable as it was. A WPF binding writes through SetValue
		/// directly and skips this CLR setter, so the side effect only happens on assignments from
		/// code, such as the one in the constructor.
		/// </summary>
		public bool IsAuthorized { get => (bool)GetValue(IsAuthorizedProperty); set { SetValue(IsAuthorizedProperty, value); if (value) IsCloudModelExportAvailable = true; } }

		/// <summary>
		/// Creates the bound collections before DataContext is set, so bindings start on empty
		/// lists rather than null. Authorization is taken from whether TokenHandler holds a current
		/// token. The option set trees themselves are built later, in Window_Loaded.
		/// </summary>
		public SolveOptionSets(Autodesk.Revit.DB.Document _doc)
		{
			InitializeComponent();
			doc = _doc;
			OptGroups = new ObservableCollection<OptGroup>();
			OptSetGroups = new ObservableCollection<OptGroup>();
			OptSetsGrouped = new OptSetGroup();
			keyMeasuresOptSetGroups = new ObservableCollection<OptGroup>();
			keyMeasuresOptSetsGrouped = new OptSetGroup();
			keyMeasuresOptSets = new ObservableCollection<OptSet>();
			ProjectFiles = new ObservableCollection<RevitProjectFile>();
			SheetGroups = new ObservableCollection<SheetSortGroup>();
			SheetGroupsFiltered = new ObservableCollection<SheetSortGroup>();
			SourceViewsFilter = new ObservableCollection<ViewModel>();
			UsedOptSetsFilter = new ObservableCollection<OptSet>();
			IsXrayInstalled = SettingTools.IsXrayInstalled();
			IsAuthorized = TokenHandler.CurrentToken != null;

			// Solve routines can only be executed when at least one of them is enabled
			string garbeRenXml = GarbeRenDefaults.GetGarbeRenXML(doc);
			// Stops at the first enabled routine. An empty routine list leaves the solve routines
			// checkbox disabled.
			bool anyRoutineEnabled = false;
			foreach (RevitSolveRoutine routine in SettingTools.GetSolveRoutines(garbeRenXml))
			{
				if (routine.IsEnabled)
				{
					anyRoutineEnabled = true;
					break;
				}
			}
			cbSolveRoutines.IsEnabled = anyRoutineEnabled;

			ErrorMessage = "";
			// IsUserCheck is off while both ShowAll flags are set. Their callbacks still fire,
			// because the default value is false, but they skip the fan-out and the refilter over
			// still-empty collections. Both filters therefore start in the show-all state.
			IsUserCheck = false;
			ShowAllSourceViews = true;
			ShowAllOptSets = true;
			IsUserCheck = true;
			// Normal is the priority whenever neither High nor Low is checked.
			JobPriority = JobPriority.Normal;
			// With the window as DataContext, XAML bindings resolve against these dependency
			// properties and command properties.
			DataContext = this;
		}

        /// <summary>
        /// Handles SelectionChanged on the tab control. That event bubbles, so selection changes in
        /// lists and combo boxes inside a tab also reach this handler. The Source and
        /// OriginalSource check keeps only changes raised by the tab control itself.
        /// </summary>
        private void optSetsTabChanged(object sender, SelectionChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(SolveOptionSets)}.{nameof(optSetsTabChanged)}", null);
			if (e.Source != tabs || e.OriginalSource != tabs) return;
			if (isTabChangeProcessing) return;
			isTabChangeProcessing = true;
			try
			{
				IsQCTabSelected = tabs.SelectedIndex == 3;

				// Populate used option sets on key measures tab
				if (tabs.SelectedIndex == 2)
				{
					// On the first visit to the key measures tab, this asks PCONTools which option
					// sets need resolving. It then selects each keyMeasuresOptSets entry whose
					// code matches one of them exactly (ordinal, case-sensitive); entries not
					// returned keep their current state. Example: returned codes A and C against
					// entries A, B and C select A and C, and leave B untouched.
					if (!isInvokedDetermineOptionSetsToResolve)
					{
						// The result is cast to IList<OptSet>. If the call or the cast throws,
						// control goes to the catch below before the flag is set.
						IList<OptSet> resolveReferences = (IList<OptSet>)PCONTools.InvokeDetermineOptionSetsToResolve(lspecFile, doc);
						foreach(var recheck in keyMeasuresOptSets)
						{
							if (resolveReferences.Any(rechecked => string.CompareOrdinal(rechecked.Code, recheck.Code) == 0)) recheck.IsSelected = true;
						}
						isInvokedDetermineOptionSetsToResolve = true;
					}
					// if nothing is checked then there are no resolution references available
					Boolean anyChecked = keyMeasuresOptSets.Any(x => x.IsSelected);
					// This check runs on every visit to the tab, not only the first, so the
					// warning repeats whenever no key measure option set is selected.
					if (!anyChecked) MessageBox.Show("There are no option sets available to resolve.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
				}
			}
			catch (Exception exp)
			{
				// Any failure in the tab handling, including the key measures lookup, is reported
				// with this warning instead of propagating out of the event handler.
				MessageBox.Show("There are no option sets available to resolve. Please ensure you have the latest version of Pipeline Connect for Revit installed for this feature to work properly.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
			}
			finally
			{
				// Cleared in finally, so an exception cannot leave the handler ignoring all later
				// tab changes.
				isTabChangeProcessing = false;
			}
		}

		/// <summary>
		/// Builds both option set trees from lspecFile over the shared OptGroups list: one into the
		/// main tab's grouped model and one into the key measures model. It then creates the QC
		/// view model over the same groups.
		/// </summary>
		private void Window_Loaded(object sender, RoutedEventArgs e)
		{
			SolveOptionSetsSelectionTools.InitializeGroups(lspecFile, OptGroups, OptSetsGrouped, OptSetGroups);
			SolveOptionSetsSelectionTools.InitializeGroups(lspecFile, OptGroups, keyMeasuresOptSetsGrouped, keyMeasuresOptSetGroups);
			QCViewModel = new SolveQcOptionSetsViewModel(lspecFile, OptGroups,
				                                           new GarbeRenXmlQcOptionSetDataService(lspecFile));
			// Restore the user's saved QC option set selections; codes that no longer exist are skipped
			string localUserLspecfile = GarbeRenDefaults.GetLspecfileUser(lspecFile);
			// Saved QC selections come from the user's copy of the lspec file. Each saved code
			// selects the first QC option set with an identical code. Codes with no match are
			// logged and ignored, so a removed option set does not stop the window from loading.
			List<OptSet> savedQcSels = GarbeRenXml.GetUserQcOptSetSels(localUserLspecfile);
			foreach (OptSet saved in savedQcSels)
			{
				IEnumerable<QcOptionSetItem> match = QCViewModel.QcOptSets.Where(qcItem => string.CompareOrdinal(qcItem.Code, saved.Code) == 0);
				if (match.Any())
				{
					match.First().IsSelected = true;
				}
				else
				{
					Logger.LogDebug($"{nameof(SolveOptionSets)}.Window_Loaded — saved QC selection '{saved.Code}' no longer exists, skipping", null);
				}
			}
		}

		// Reload all option sets
		private void ReloadOptSets()
		{
			// Rebuilds the main tab's tree from OptSets and the groups currently selected for that
			// tab.
			Logger.LogDebug($"{nameof(SolveOptionSets)}.{nameof(ReloadOptSets)}", null);
			RebuildOptSetTree(OptSetsGrouped, OptSetGroups, OptSets);
		}

		// Reload key measures option sets
		private void ReloadOptSetsKeyMeasures()
		{
			Logger.LogDebug($"{nameof(SolveOptionSets)}.{nameof(ReloadOptSetsKeyMeasures)}", null);
			RebuildOptSetTree(keyMeasuresOptSetsGrouped, keyMeasuresOptSetGroups, keyMeasuresOptSets);
		}

		// Rebuilds the QC option set tree
		private void ReloadOptSetsQC()
		{
			Logger.LogDebug($"{nameof(SolveOptionSets)}.{nameof(ReloadOptSetsQC)}", null);
			// QCViewModel is null until Window_Loaded creates it, so a group selection change
			// before then does nothing.
			if (QCViewModel != null)
			{
				QCViewModel.RebuildTree();
			}
		}

		/// <summary>
		/// Each of the three group selection handlers rebuilds only its own tab's tree.
		/// </summary>
		private void OptSetGroup_SelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			ReloadOptSets();
		}

		private void KeyMeasuresOptSetGroup_SelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			ReloadOptSetsKeyMeasures();
		}

		private void QcOptSetGroup_SelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			ReloadOptSetsQC();
		}

		// Rebuilds an option set tree when an option set group's option set lists are changed
		private void RebuildOptSetTree(OptSetGroup group, ObservableCollection<OptGroup> groups, ObservableCollection<OptSet> optSets)
		{
			// Passes new List copies of the option sets and groups; the items themselves are
			// shared with the live observable collections.
			Logger.LogDebug($"{nameof(SolveOptionSets)}.{nameof(RebuildOptSetTree)}", null);
			group.BuildOptSetTree(optSets.ToList<OptSet>(), groups.ToList<OptGroup>(), false);
		}

		// Update the filtered option sets and view lists
		public void UpdateFilteredUsedRefs()
		{
			// Rebuilds SheetGroupsFiltered from the full SheetGroups tree in three passes. The
			// first pass records the option set codes of views currently selected in the old
			// filtered tree. The second copies each view whose source view is checked and whose
			// option set is selected, dropping empty branches. The third reselects views in the
			// new tree by code. The first pass must run before SheetGroupsFiltered is replaced, or
			// the selection would be lost.
			Logger.LogDebug($"{nameof(SolveOptionSets)}.{nameof(UpdateFilteredUsedRefs)}", null);
			// Codes are compared lower-cased with ordinal comparison, so A1 and a1 count as one
			// code, and each code is added only once.
			List<OptSet> filteredKeyMeasures = new List<OptSet>();
			foreach (SheetSortGroup ssg in SheetGroupsFiltered)
			{
				foreach (SheetSubsortGroup sssg in ssg.SheetSubsorts)
				{
					foreach (ViewSheetModel vsm in sssg.Sheets)
					{
						foreach (ViewModel vm in vsm.Views)
						{
							if (vm.IsSelected)
							{
								IEnumerable<OptSet> result = filteredKeyMeasures.Where(ostTmp => string.CompareOrdinal(ostTmp.Code.ToLower(), vm.OptSetCode.ToLower()) == 0);
								// The OptSet built here carries only the code, with an empty
								// second argument. It serves purely as a code holder for the
								// reselect pass.
								if (result.Count() < 1) filteredKeyMeasures.Add(new OptSet(vm.OptSetCode, ""));
							}
						}
					}
				}
			}

			List<SheetSortGroup> outSortGroups = new List<SheetSortGroup>();
			foreach (SheetSortGroup ssg in SheetGroups)
			{
				// New group, subsort and sheet objects are created for the filtered tree, so the
				// unfiltered SheetGroups nodes are never modified. Subsorts and sheets in the copy
				// start expanded.
				SheetSortGroup newSsg = new SheetSortGroup(ssg.Name);
				foreach (SheetSubsortGroup sssg in ssg.SheetSubsorts)
				{
					SheetSubsortGroup newSssg = new SheetSubsortGroup(sssg.Name) { IsExpanded = true };
					foreach (ViewSheetModel vsm in sssg.Sheets)
					{
						ViewSheetModel newVsm = new ViewSheetModel(vsm.ViewSheet){ Name = vsm.Name, IsExpanded = true };
						foreach (ViewModel vm in vsm.Views)
						{
							// A view passes this test when some SourceViewsFilter entry is checked
							// and has the same source view name, ignoring case. IsChecked is
							// nullable, and null is treated as unchecked.
							IEnumerable<ViewModel> filteredViews = SourceViewsFilter.Where(sv => 
							{ 
								bool? result = sv.IsChecked;
								if (result == true)
								{
									result = string.CompareOrdinal(sv.SourceViewName.ToLower(), vm.SourceViewName.ToLower()) == 0 ? result : false;
								}
								return result.GetValueOrDefault();
							});
							if (filteredViews.Count() > 0)
							{
								// The view must also match an option set selected in
								// UsedOptSetsFilter by lower-cased code. Example: with source view
								// Level 1 checked and option set B unselected, a Level 1 view
								// tagged B is dropped, while a Level 1 view tagged A is kept.
								IEnumerable<OptSet> filteredOptSets = UsedOptSetsFilter.Where(os => { return os.IsSelected && (string.CompareOrdinal(os.Code.ToLower(), vm.OptSetCode.ToLower()) == 0); });
								if (filteredOptSets.Count() > 0)
								{
									// The copied view takes the original View plus its code,
									// source name and title. Its selection is not copied; only the
									// last pass restores it.
									ViewModel tmpVm = new ViewModel(vm.View){ OptSetCode = vm.OptSetCode, SourceViewName = vm.SourceViewName, ViewTitle = vm.ViewTitle };
									newVsm.Views.Add(tmpVm);
								}
							}
						}
						// Pruning works bottom-up: a sheet with no surviving views is dropped,
						// then a subsort with no sheets, then a sort group with no subsorts.
						if (newVsm.Views.Count > 0) newSssg.Sheets.Add(newVsm);
					}
					if (newSssg.Sheets.Count > 0) newSsg.SheetSubsorts.Add(newSssg);
				}
				if (newSsg.SheetSubsorts.Count > 0)
				{
					// Subsorts are sorted by name in the filtered tree, while sort groups and
					// sheets keep the order they have in SheetGroups.
					newSsg.SheetSubsorts = new ObservableCollection<SheetSubsortGroup>((newSsg.SheetSubsorts.OrderBy(sssgTmp => sssgTmp.Name)).ToList());
					outSortGroups.Add(newSsg);
				}
			}
			// Assigning a new collection, rather than clearing the old one, raises the dependency
			// property change that makes the bound tree refresh.
			SheetGroupsFiltered = new ObservableCollection<SheetSortGroup>(outSortGroups);

			// Reselection is by option set code, so one selected view selects every visible view
			// that shares its code. Example: if only the Level 1 view of code A was selected, the
			// Level 2 view of code A is selected too after the rebuild.
			foreach (SheetSortGroup ssg in SheetGroupsFiltered)
			{
				foreach (SheetSubsortGroup sssg in ssg.SheetSubsorts)
				{
					foreach (ViewSheetModel vsm in sssg.Sheets)
					{
						foreach (ViewModel vm in vsm.Views)
						{
							IEnumerable<OptSet> result = filteredKeyMeasures.Where(ostTmp => string.CompareOrdinal(ostTmp.Code.ToLower(), vm.OptSetCode.ToLower()) == 0);
							if (result.Count() > 0) vm.IsSelected = true;
						}
					}
				}
			}
		}

		/// <summary>
		/// Runs after an option set filter checkbox is clicked. It refilters, then sets the ShowAll
		/// header to true only when every entry in the filter is selected. IsUserCheck is turned
		/// off first, so writing the header does not push its value back onto the items. Example:
		/// three sets with one cleared give ShowAllOptSets false, and the other two stay selected.
		/// </summary>
		private void UsedOptSets_Click(object sender, RoutedEventArgs e)
		{
			Logger.LogDebug($"{nameof(SolveOptionSets)}.{nameof(UsedOptSets_Click)}", null);
			UpdateFilteredUsedRefs();
			IsUserCheck = false;
			foreach (OptSet setShow in UsedOptSetsFilter)
			{
				if (setShow.IsSelected == false)
				{
					ShowAllOptSets = false;
					IsUserCheck = true;
					return;
				}
			}
			ShowAllOptSets = true;
			IsUserCheck = true;
		}

		/// <summary>
		/// Same as UsedOptSets_Click, but for source views. Only an IsChecked of exactly false
		/// counts as unchecked here, so an item whose IsChecked is null still lets the header
		/// become true.
		/// </summary>
		private void UsedSourceView_Click(object sender, RoutedEventArgs e)
		{
			Logger.LogDebug($"{nameof(SolveOptionSets)}.{nameof(UsedSourceView_Click)}", null);
			UpdateFilteredUsedRefs();
			IsUserCheck = false;
			foreach (ViewModel viewShow in SourceViewsFilter)
			{
				if (viewShow.IsChecked == false)
				{
					ShowAllSourceViews = false;
					IsUserCheck = true;
					return;
				}
			}
			ShowAllSourceViews = true;
			IsUserCheck = true;
		}

		/// <summary>
		/// Selects exactly the option sets used in the document. Every entry is cleared first; then
		/// each entry whose code appears in the ProjectTools list, compared ordinal and
		/// case-sensitive, is selected again.
		/// </summary>
		private void SelectUsed_Click(object sender, RoutedEventArgs e)
		{
			Logger.LogDebug($"{nameof(SolveOptionSets)}.{nameof(SelectUsed_Click)}", null);
			foreach (OptSet os in OptSets) os.IsSelected = false;
			List<OptSet> usedOptSets = ProjectTools.GetUsedOptSets(doc);
			foreach (OptSet os in OptSets)
			{
				IEnumerable<OptSet> result = usedOptSets.Where(x => string.CompareOrdinal(x.Code, os.Code) == 0);
				if (result.Count() > 0) os.IsSelected = true;
			}
		}

		#region public commands
        /// <summary>
        /// Returns an observable command for OK button.
        /// </summary>
        public ICommand OkCommand => new RelayCommand(OkCommand_Execute, OkCommand_CanExecute);
        /// <summary>
        /// Enables OK only when at least one project file is checked and the current tab has
        /// something to solve. That means an enabled and selected option set on tab 0 or 2, a
        /// selected QC option set with no remote-solve blocker on tab 3, or a selected view in the
        /// filtered sheet tree on any other tab index.
        /// </summary>
        private bool OkCommand_CanExecute(object obj)
        {
            // Validate

            //had to verify some project file is selected
            Boolean isSaveTo = false;
            foreach (RevitProjectFile pf in ProjectFiles)
            {
                if (pf.IsChecked)
                {
                    isSaveTo = true;
                    break;
                }
            }
            if (isSaveTo == false)
            {
                return false;
            }

            // On the option set tabs, a disabled option set does not count even when it is
            // selected.
            if (tabs.SelectedIndex == 0)
            {
                //had to verify something was selected
                foreach (OptSet os in OptSets)
                {
                    if (os.IsEnabled && os.IsSelected)
                    {
                        return true;
                    }
                }
            }
			else if (tabs.SelectedIndex == 2)
			{
				//had to verify something was selected
				foreach (OptSet os in keyMeasuresOptSets)
				{
					if (os.IsEnabled && os.IsSelected)
					{
						return true;
					}
				}
			}
			else if (tabs.SelectedIndex == 3)
			{
				// Remote solve may be blocked on the QC tab, and a QC option set must be selected
				if (QcRemoteSolveBlockingMessage() != null)
				{
					return false;
				}
				// QCViewModel is still null before Window_Loaded, which leaves OK disabled on the
				// QC tab.
				if (QCViewModel != null && QCViewModel.GetSelectedQcOptSets().Count > 0)
				{
					return true;
				}
			}
			else
            {
                //Only have to verify something was selected,
                //because the checkbox states were turned off or on already by the event
                foreach (SheetSortGroup ssg in SheetGroupsFiltered)
                {
                    foreach (SheetSubsortGroup sssg in ssg.SheetSubsorts)
                    {
                        foreach (ViewSheetModel vsm in sssg.Sheets)
                        {
                            foreach (ViewModel vm in vsm.Views)
                            {
                                if (vm.IsSelected)
                                {
                                    return true;
                                }
                            }
                        }
                    }
                }
            }

            return false;
        }

        private void OkCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(SolveOptionSets)}.{nameof(OkCommand_Execute)}", null);
            // Setting DialogResult is only valid on a window opened with ShowDialog, and there it
            // also ends the dialog.
            DialogResult = true;
            Close();
        }

        /// <summary>
        /// Returns an observable command for Cancel button.
        /// </summary>
        public ICommand CancelCommand => new RelayCommand(CancelCommand_Execute, CancelCommand_CanExecute);
        /// <summary>
        /// Always enables Cancel, and doubles as the place where ErrorMessage is recomputed on each
        /// command requery. The message is cleared, then set to the authorization notice when a
        /// cloud model is to be solved on the server while no server in the queue is authorized. A
        /// QC blocker, if there is one, replaces it last. Example: server solve, cloud model, no
        /// authorized server and a QC tab blocker together show the QC text.
        /// </summary>
        private bool CancelCommand_CanExecute(object obj)
        {
            //Validation
            ErrorMessage = "";
			if (Directory.Exists(DispatchQueue))
			{
				DirectoryInfo di = new DirectoryInfo(DispatchQueue);
				// if there are no servers fully authorized for cloud models and we are attempting to solve on a server, then give the user information showing why they can't do this.
				if (SolveOnServer && CloudModel && !GarbeRen.Common.Models.Server.AreAnyServersAuthorized(di)) ErrorMessage = "GarbeRen Remote Requires Autodesk Doc’s Authorization";
			}
			// a QC remote solve blocker takes precedence over the message above
			ErrorMessage = QcRemoteSolveBlockingMessage() ?? ErrorMessage;

			return true;
        }

		/// <summary>
		/// Returns a message when a remote (SolveOnServer) solve must be blocked on the QC option sets tab,
		/// null when solving locally or when remote solve is available. Remote solve is blocked when no
		/// server in the dispatch queue supports QC option sets, or when any server there does not.
		/// </summary>
		private string QcRemoteSolveBlockingMessage()
		{
			// The three early returns limit the blocker to a server solve on the QC tab with an
			// existing queue folder. In every other case null is returned and other messages stay
			// in place.
			if (!SolveOnServer) return null;
			if (tabs.SelectedIndex != 3) return null;
			if (!Directory.Exists(DispatchQueue)) return null;
			DirectoryInfo di = new DirectoryInfo(DispatchQueue);
			List<GarbeRen.Common.Models.Server> servers = GarbeRen.Common.Models.Server.GetServers(di);
			// An empty server list also takes this branch, since Any returns false.
			if (!servers.Any(s => s.HasQcOptionSets))
			{
				return "QC Remote Solve requires a running GarbeRen Remote server with QC Option Set support";
			}
			// Mixed support still blocks, because any server in the queue may pick up the job.
			// Example: server A with QC support and server B without gives this message; if both
			// have support, null is returned.
			if (servers.Any(s => !s.HasQcOptionSets))
			{
				return "QC Remote Solve is unavailable: a GarbeRen Remote server without QC Option Set support is running in the dispatch queue and could pick up the QC job. Update or stop that server first.";
			}
			return null;
		}

		private void CancelCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(SolveOptionSets)}.{nameof(CancelCommand_Execute)}", null);
            // Closes without setting DialogResult, which a modal dialog then reports as false.
            Close();
        }

        /// <summary>
        /// Returns an observable command for Add Optionset group button.
        /// </summary>
        public ICommand AddOptSetGroupCommand => new RelayCommand(AddOptSetGroupCommand_Execute, AddOptSetGroupCommand_CanExecute);
        private bool AddOptSetGroupCommand_CanExecute(object obj)
        {
            // The main tab's group commands go through SolveOptionSetsSelectionTools against
            // OptSetGroups. The key measures versions below do the same against
            // keyMeasuresOptSetGroups.
            return SolveOptionSetsSelectionTools.IsAddOptSetGroupAvailable(OptGroups, OptSetGroups);
        }
       private void AddOptSetGroupCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(SolveOptionSets)}.{nameof(AddOptSetGroupCommand_Execute)}", null);
            SolveOptionSetsSelectionTools.AddOptSetGroup(OptGroups, OptSetGroups);
        }

        /// <summary>
        /// Returns an observable command for Remove Optionset group button.
        /// </summary>
        public ICommand RemoveOptSetGroupCommand => new RelayCommand(RemoveOptSetGroupCommand_Execute, RemoveOptSetGroupCommand_CanExecute);
        private bool RemoveOptSetGroupCommand_CanExecute(object obj)
        {
            return SolveOptionSetsSelectionTools.IsRemoveOptSetGroupAvailable(OptSetGroups);
        }
        private void RemoveOptSetGroupCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(SolveOptionSets)}.{nameof(RemoveOptSetGroupCommand_Execute)}", null);
            // ReloadOptSets is handed to the removal as the callback that rebuilds the main tree.
            SolveOptionSetsSelectionTools.RemoveOptSetGroup(OptSetGroups, ReloadOptSets);
        }

        /// <summary>
        /// Returns an observable command for OptSet Group click.
        /// </summary>
        public ICommand OptSetGroupClickCommand => new RelayCommand((x) => OptSetGroupClickCommand_Execute((OptSetGroup)x), OptSetGroupClickCommand_CanExecute);
			private bool OptSetGroupClickCommand_CanExecute(object obj)
        {
            return true;
        }
        /// <summary>
        /// The command lambda casts the click parameter to OptSetGroup, so the XAML must pass the
        /// group itself; the toggling is done by SolveOptionSetsSelectionTools.
        /// </summary>
        private void OptSetGroupClickCommand_Execute(OptSetGroup osg)
        {
            Logger.LogDebug($"{nameof(SolveOptionSets)}.{nameof(OptSetGroupClickCommand_Execute)}", null);
            SolveOptionSetsSelectionTools.ToggleSelectionForOptSetGroup(osg);
        }

        /// <summary>
        /// Returns an observable command for Check all options sets.
        /// </summary>
        public ICommand CheckAllCommand => new RelayCommand(CheckAllCommand_Execute, CheckAllCommand_CanExecute);
        private bool CheckAllCommand_CanExecute(object obj)
        {
            return true;
        }
		private void CheckAllCommand_Execute(object obj)
		{
			Logger.LogDebug($"{nameof(SolveOptionSets)}.{nameof(CheckAllCommand_Execute)}", null);
			// Parameters that are not an OptSetGroup are ignored rather than cast. The uncheck,
			// expand and collapse commands below follow the same rule.
			if (obj is OptSetGroup)
			{
				OptSetGroup osg = (OptSetGroup)obj;
				SolveOptionSetsSelectionTools.SetSelectionForOptSetGroup(osg, true);
			}
		}

        /// <summary>
        /// Returns an observable command for Uncheck all options sets.
        /// </summary>
        public ICommand UncheckAllCommand => new RelayCommand(UncheckAllCommand_Execute, UncheckAllCommand_CanExecute);
			private bool UncheckAllCommand_CanExecute(object obj)
			{
				return true;
			}
			private void UncheckAllCommand_Execute(object obj)
			{
				Logger.LogDebug($"{nameof(SolveOptionSets)}.{nameof(UncheckAllCommand_Execute)}", null);
				if (obj is OptSetGroup)
				{
					OptSetGroup osg = (OptSetGroup)obj;
					SolveOptionSetsSelectionTools.SetSelectionForOptSetGroup(osg, false);
				}
			}

        /// <summary>
        /// Returns an observable command for Expand all options sets.
        /// </summary>
        public ICommand ExpandAllCommand => new RelayCommand(ExpandAllCommand_Execute, ExpandAllCommand_CanExecute);
		private bool ExpandAllCommand_CanExecute(object obj)
		{
			return true;
		}
		private void ExpandAllCommand_Execute(object obj)
		{
			Logger.LogDebug($"{nameof(SolveOptionSets)}.{nameof(ExpandAllCommand_Execute)}", null);
			if (obj is OptSetGroup)
			{
				OptSetGroup osg = (OptSetGroup)obj;
				SolveOptionSetsSelectionTools.SetExpandStateForOptSetGroup(osg, true);
			}
		}

        /// <summary>
        /// Returns an observable command for Collapse all options sets.
        /// </summary>
        public ICommand CollapseAllCommand => new RelayCommand(CollapseAllCommand_Execute, CollapseAllCommand_CanExecute);
		private bool CollapseAllCommand_CanExecute(object obj)
		{
			return true;
		}
		private void CollapseAllCommand_Execute(object obj)
		{
			Logger.LogDebug($"{nameof(SolveOptionSets)}.{nameof(CollapseAllCommand_Execute)}", null);
			if (obj is OptSetGroup)
			{
				OptSetGroup osg = (OptSetGroup)obj;
				SolveOptionSetsSelectionTools.SetExpandStateForOptSetGroup(osg, false);
			}
		}


		/// <summary>
		/// Returns an observable command for Add Optionset group button.
		/// </summary>
		public ICommand AddKeyMeasuresOptSetGroupCommand => new RelayCommand(AddKeyMeasuresOptSetGroupCommand_Execute, AddKeyMeasuresOptSetGroupCommand_CanExecute);
        private bool AddKeyMeasuresOptSetGroupCommand_CanExecute(object obj)
        {
            return SolveOptionSetsSelectionTools.IsAddOptSetGroupAvailable(OptGroups, keyMeasuresOptSetGroups);
		}
       private void AddKeyMeasuresOptSetGroupCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(SolveOptionSets)}.{nameof(AddKeyMeasuresOptSetGroupCommand_Execute)}", null);
            SolveOptionSetsSelectionTools.AddOptSetGroup(OptGroups, keyMeasuresOptSetGroups);
        }

        /// <summary>
        /// Returns an observable command for Remove Optionset group button.
        /// </summary>
        public ICommand RemoveKeyMeasuresOptSetGroupCommand => new RelayCommand(RemoveKeyMeasuresOptSetGroupCommand_Execute, RemoveKeyMeasuresOptSetGroupCommand_CanExecute);
        private bool RemoveKeyMeasuresOptSetGroupCommand_CanExecute(object obj)
        {
            return SolveOptionSetsSelectionTools.IsRemoveOptSetGroupAvailable(keyMeasuresOptSetGroups);
        }
        private void RemoveKeyMeasuresOptSetGroupCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(SolveOptionSets)}.{nameof(RemoveKeyMeasuresOptSetGroupCommand_Execute)}", null);
            // ReloadOptSetsKeyMeasures rebuilds the key measures tree after the removal, mirroring
            // the main tab.
            SolveOptionSetsSelectionTools.RemoveOptSetGroup(keyMeasuresOptSetGroups, ReloadOptSetsKeyMeasures);
        }



        /// <summary>
        /// Returns an observable command for Check all project files.
        /// </summary>
        public ICommand CheckAllProjectFilesCommand => new RelayCommand(CheckAllProjectFilesCommand_Execute, CheckAllProjectFilesCommand_CanExecute);
        private bool CheckAllProjectFilesCommand_CanExecute(object obj)
        {
            return true;
        }
        private void CheckAllProjectFilesCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(SolveOptionSets)}.{nameof(CheckAllProjectFilesCommand_Execute)}", null);
            foreach (RevitProjectFile pf in ProjectFiles)
            {
                // Only enabled project files are checked, while the uncheck command below clears
                // every file, disabled ones included.
                if (pf.IsEnabled) pf.IsChecked = true;
            }
        }

        /// <summary>
        /// Returns an observable command for Uncheck all project files.
        /// </summary>
        public ICommand UncheckAllProjectFilesCommand => new RelayCommand(UncheckAllProjectFilesCommand_Execute, UncheckAllProjectFilesCommand_CanExecute);
        private bool UncheckAllProjectFilesCommand_CanExecute(object obj)
        {
            return true;
        }
        private void UncheckAllProjectFilesCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(SolveOptionSets)}.{nameof(UncheckAllProjectFilesCommand_Execute)}", null);
            foreach (RevitProjectFile pf in ProjectFiles)
            {
                pf.IsChecked = false;
            }
        }



        /// <summary>
        /// Returns an observable command for Check all options sets.
        /// </summary>
        public ICommand CheckAllUsedCommand => new RelayCommand(CheckAllUsedCommand_Execute, CheckAllUsedCommand_CanExecute);
        private bool CheckAllUsedCommand_CanExecute(object obj)
        {
            return true;
        }
        private void CheckAllUsedCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(SolveOptionSets)}.{nameof(CheckAllUsedCommand_Execute)}", null);
            // Selection is applied to each sort group of the filtered tree and, through
            // SelAllSets, to its contents. The unfiltered SheetGroups nodes are separate objects
            // and keep their own state.
            foreach (SheetSortGroup ssg in SheetGroupsFiltered)
            {
                ssg.IsSelected = true;
                ssg.SelAllSets(true);
            }
        }

        /// <summary>
        /// Returns an observable command for Uncheck all options sets.
        /// </summary>
        public ICommand UncheckAllUsedCommand => new RelayCommand(UncheckAllUsedCommand_Execute, UncheckAllUsedCommand_CanExecute);
        private bool UncheckAllUsedCommand_CanExecute(object obj)
        {
            return true;
        }
        private void UncheckAllUsedCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(SolveOptionSets)}.{nameof(UncheckAllUsedCommand_Execute)}", null);
            foreach (SheetSortGroup ssg in SheetGroupsFiltered)
            {
                ssg.IsSelected = false;
                ssg.SelAllSets(false);
            }
        }

        /// <summary>
        /// Returns an observable command for Expand all options sets.
        /// </summary>
        public ICommand ExpandAllUsedCommand => new RelayCommand(ExpandAllUsedCommand_Execute, ExpandAllUsedCommand_CanExecute);
        private bool ExpandAllUsedCommand_CanExecute(object obj)
        {
            return true;
        }
        private void ExpandAllUsedCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(SolveOptionSets)}.{nameof(ExpandAllUsedCommand_Execute)}", null);
            // Expands every level of the filtered tree: sort groups, subsorts and sheets.
            // ExpandAllSheetsCommand further down expands only the sheet level.
            foreach (SheetSortGroup ssg in SheetGroupsFiltered)
            {
                ssg.IsExpanded = true;
                foreach (SheetSubsortGroup sssg in ssg.SheetSubsorts)
                {
                    sssg.IsExpanded = true;
                    foreach (ViewSheetModel sheet in sssg.Sheets)
                    {
                        sheet.IsExpanded = true;
                    }
                }
            }
        }

        /// <summary>
        /// Returns an observable command for Collapse all options sets.
        /// </summary>
        public ICommand CollapseAllUsedCommand => new RelayCommand(CollapseAllUsedCommand_Execute, CollapseAllUsedCommand_CanExecute);
        private bool CollapseAllUsedCommand_CanExecute(object obj)
        {
            return true;
        }
        private void CollapseAllUsedCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(SolveOptionSets)}.{nameof(CollapseAllUsedCommand_Execute)}", null);
            foreach (SheetSortGroup ssg in SheetGroupsFiltered)
            {
                ssg.IsExpanded = false;
                foreach (SheetSubsortGroup sssg in ssg.SheetSubsorts)
                {
                    sssg.IsExpanded = false;
                    foreach (ViewSheetModel sheet in sssg.Sheets)
                    {
                        sheet.IsExpanded = false;
                    }
                }
            }
        }



        /// <summary>
        /// Returns an observable command for used sheet click.
        /// </summary>
        public ICommand UsedRefSheetClickCommand => new RelayCommand((x) => UsedRefSheetClickCommand_Execute((ViewSheetModel)x), UsedRefSheetClickCommand_CanExecute);
			private bool UsedRefSheetClickCommand_CanExecute(object obj)
        {
            return true;
        }
        private void UsedRefSheetClickCommand_Execute(ViewSheetModel vsm)
        {
            Logger.LogDebug($"{nameof(SolveOptionSets)}.{nameof(UsedRefSheetClickCommand_Execute)}", null);
            // The checkbox has already toggled IsSelected by the time its command runs. This
            // method reads the new state and pushes it down through SelAllSets.
            if (vsm.IsSelected)
            {
                vsm.SelAllSets(true);
            }
            else
            {
                vsm.SelAllSets(false);
            }
        }

        /// <summary>
        /// Returns an observable command for used sheet subsort click.
        /// </summary>
        public ICommand UsedRefSubsortClickCommand => new RelayCommand((x) => UsedRefSubsortClickCommand_Execute((SheetSubsortGroup)x), UsedRefSubsortClickCommand_CanExecute);
			private bool UsedRefSubsortClickCommand_CanExecute(object obj)
        {
            return true;
        }
        private void UsedRefSubsortClickCommand_Execute(SheetSubsortGroup sssg)
        {
            Logger.LogDebug($"{nameof(SolveOptionSets)}.{nameof(UsedRefSubsortClickCommand_Execute)}", null);
            // Same rule as the sheet click, one level up: the new subsort state is passed down to
            // its sheets and views.
            if (sssg.IsSelected)
            {
                sssg.SelAllSets(true);
            }
            else
            {
                sssg.SelAllSets(false);
            }
        }

        /// <summary>
        /// Returns an observable command for used sort click.
        /// </summary>
        public ICommand UsedRefSortClickCommand => new RelayCommand((x) => UsedRefSortClickCommand_Execute((SheetSortGroup)x), UsedRefSortClickCommand_CanExecute);
			private bool UsedRefSortClickCommand_CanExecute(object obj)
        {
            return true;
        }
        private void UsedRefSortClickCommand_Execute(SheetSortGroup ssg)
        {
            Logger.LogDebug($"{nameof(SolveOptionSets)}.{nameof(UsedRefSortClickCommand_Execute)}", null);
            // Same rule again, for a whole sort group of the filtered tree.
            if (ssg.IsSelected)
            {
                ssg.SelAllSets(true);
            }
            else
            {
                ssg.SelAllSets(false);
            }
        }

        /// <summary>
        /// Returns an observable command for Expand sheets.
        /// </summary>
        public ICommand ExpandAllSheetsCommand => new RelayCommand(ExpandAllSheetsCommand_Execute, ExpandAllSheetsCommand_CanExecute);
        private bool ExpandAllSheetsCommand_CanExecute(object obj)
        {
            return true;
        }
        private void ExpandAllSheetsCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(SolveOptionSets)}.{nameof(ExpandAllSheetsCommand_Execute)}", null);
            // Only sheets are expanded; sort groups and subsorts keep their current state.
            foreach (SheetSortGroup ssg in SheetGroupsFiltered)
            {
                foreach (SheetSubsortGroup sssg in ssg.SheetSubsorts)
                {
                    foreach (ViewSheetModel sheet in sssg.Sheets)
                    {
                        sheet.IsExpanded = true;
                    }
                }
            }
        }

        /// <summary>
        /// Returns an observable command for Collapse sheets.
        /// </summary>
        public ICommand CollapseAllSheetsCommand => new RelayCommand(CollapseAllSheetsCommand_Execute, CollapseAllSheetsCommand_CanExecute);
        private bool CollapseAllSheetsCommand_CanExecute(object obj)
        {
            return true;
        }
        private void CollapseAllSheetsCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(SolveOptionSets)}.{nameof(CollapseAllSheetsCommand_Execute)}", null);
            foreach (SheetSortGroup ssg in SheetGroupsFiltered)
            {
                foreach (SheetSubsortGroup sssg in ssg.SheetSubsorts)
                {
                    foreach (ViewSheetModel sheet in sssg.Sheets)
                    {
                        sheet.IsExpanded = false;
                    }
                }
            }
        }



        /// <summary>
        /// Returns an observable command for Solve On Server button.
        /// </summary>
        public ICommand SolveOnServerCommand => new RelayCommand(SolveOnServerCommand_Execute, SolveOnServerCommand_CanExecute);
        private bool SolveOnServerCommand_CanExecute(object obj)
        {
			// Besides answering, this keeps the cloud model export flag in step. While solving on
			// the server it is available; otherwise it is available only when the user is
			// authorized. Any exception is logged and handled like a missing queue, which clears
			// SolveOnServer.
			try
			{
	            // A null or missing dispatch queue makes this return false. The Solve On Server
	            // checkbox follows its command's CanExecute, so it is then disabled and cleared.
	            if (!Directory.Exists(DispatchQueue)) { SolveOnServer = false; return false; }
				DirectoryInfo di = new DirectoryInfo(DispatchQueue);
	            // Directory.Exists has already passed, so this branch is normally taken, and it
	            // returns true whatever SolveOnServer is.
	            if (di.Exists)
	            {
					// solve on server option is allowed
		            // when solving on the server, leave the cloud model checkbox enabled so they have the option to convert to central for export
					if (SolveOnServer) IsCloudModelExportAvailable = true;
		            // if the user does not want to solve on the server but they are authorized then leave the cloud model checkbox enabled
		            if (!SolveOnServer)
		            {
			            IsCloudModelExportAvailable = false;
			            if (IsAuthorized) IsCloudModelExportAvailable = true;
		            }
					return true;
	            }
			}
			catch (Exception e)
			{
				Logger.LogWarning(e);
			}
			// Reached after an exception, or if the folder disappears between the two existence
			// checks.
			SolveOnServer = false; //solve on server option is not allowed
			return false;
		}
        private void SolveOnServerCommand_Execute(object obj)
        {
            // Only logs; this command has its effect through its CanExecute.
            Logger.LogDebug($"{nameof(SolveOptionSets)}.{nameof(SolveOnServerCommand_Execute)}", null);
        }

        /// <summary>
        /// Returns an observable command for Check High Priority button.
        /// </summary>
        public ICommand CheckHighCommand => new RelayCommand(CheckHighCommand_Execute, CheckHighCommand_CanExecute);
        /// <summary>
        /// Apart from answering, this clears the High box and resets the priority to Normal
        /// whenever there is no dispatch queue or server solving is off. Turning off Solve On
        /// Server therefore drops a chosen priority on the next requery.
        /// </summary>
        private bool CheckHighCommand_CanExecute(object obj)
        {
            // High is allowed only when the queue folder exists and server solving is on. An
            // exception is logged and handled like the disabled case.
            try
            {
                if (!Directory.Exists(DispatchQueue)) return false;
                DirectoryInfo di = new DirectoryInfo(DispatchQueue);

                if (SolveOnServer) return true;
            }
            catch (Exception e)
            {
                Logger.LogWarning(e);
            }
			PriorityHigh = false;
            JobPriority = JobPriority.Normal;
            return false;
        }

        private void CheckHighCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(SolveOptionSets)}.{nameof(CheckHighCommand_Execute)}", null);
            // The command parameter must be this window itself, since it is cast to
            // SolveOptionSets; the checkbox state has already been toggled when this runs.
            // Example: checking High while Low is checked gives JobPriority High and clears Low,
            // and unchecking High gives Normal.
            SolveOptionSets ctrl = (SolveOptionSets)obj;
            if (ctrl.PriorityHigh)
            {
                ctrl.JobPriority = JobPriority.High;
                // High and Low exclude each other; unchecking either one leaves Normal.
                ctrl.PriorityLow = false;
            }
            else if (ctrl.PriorityHigh == false) ctrl.JobPriority = JobPriority.Normal;
        }

        /// <summary >
        /// Returns an observable command for Check Low Priority button.
        /// </summary>
        public ICommand CheckLowCommand => new RelayCommand(CheckLowCommand_Execute, CheckLowCommand_CanExecute);
        /// <summary>
        /// Mirror of CheckHighCommand_CanExecute for Low. It also clears the Low box and resets
        /// JobPriority to Normal whenever server solving is unavailable.
        /// </summary>
        private bool CheckLowCommand_CanExecute(object obj)
        {
            try
            {
                if (!Directory.Exists(DispatchQueue)) return false;
                DirectoryInfo di = new DirectoryInfo(DispatchQueue);
                if (SolveOnServer) return true;
            }
            catch (Exception e)
            {
                Logger.LogWarning(e);
            }
			PriorityLow = false;
            JobPriority = JobPriority.Normal;
            return false;
        }

        private void CheckLowCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(SolveOptionSets)}.{nameof(CheckLowCommand_Execute)}", null);
            // Same parameter rule as CheckHighCommand_Execute. Example: checking Low while High is
            // checked sets JobPriority to Low and clears High, and unchecking Low sets Normal.
            SolveOptionSets ctrl = (SolveOptionSets)obj;
			if (ctrl.PriorityLow)
			{
				ctrl.JobPriority = JobPriority.Low;
				ctrl.PriorityHigh = false;
			}
			else if (ctrl.PriorityLow == false) ctrl.JobPriority = JobPriority.Normal;
		}
		#endregion
	}
}
