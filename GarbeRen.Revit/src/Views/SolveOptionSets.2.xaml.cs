/*
 * A WPF dialog in which the user picks what to solve in a Revit document: option sets chosen
 * through groups, key-measure option sets, QC option sets, or views on sheets filtered by source
 * view and option set, along with project files, export formats and remote-solve settings. All
 * state lives in dependency properties on the window itself, and the constructor sets DataContext
 * to the window so the XAML binds straight to those properties and to the RelayCommand properties.
 * The creator of the window must assign lspecFile (and OptSets) before it loads, because
 * Window_Loaded builds the group trees and the QC view model from them. The selected tab decides
 * what OK requires: index 0 for option sets, 2 for key measures, 3 for QC, and any other index for
 * the filtered sheet tree. OK closes with DialogResult true, while Cancel closes without setting
 * it; either way the selections remain in the public properties.
 */
#pragma warning disable ATV0121
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.Models;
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
using QcOptSets = GarbeRen.Revit.QcOptionSets;
using Logger = GarbeRen.Logging.Logger;

namespace GarbeRen.Revit.Views
{
	public partial class SolveOptionSets : Window
	{
		/// <summary>
		/// Each dependency property below has a CLR wrapper that only calls SetValue or GetValue.
		/// XAML bindings set the dependency property directly and skip the wrapper, so any extra
		/// logic in a wrapper (see IsAuthorized) runs only when code assigns through it.
		/// </summary>
		public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(SolveOptionSets));
		public static readonly DependencyProperty ProjectSettingsProperty = DependencyProperty.Register("ProjectSettings", typeof(GarbeRen.Common.Models.ProjectSettings), typeof(SolveOptionSets));
		public static readonly DependencyProperty IsXrayInstalledProperty = DependencyProperty.Register("IsXrayInstalled", typeof(bool), typeof(SolveOptionSets));
		public static readonly DependencyProperty ExportFBXProperty = DependencyProperty.Register("ExportFBX", typeof(bool), typeof(SolveOptionSets));
		public static readonly DependencyProperty ExportXrayProperty = DependencyProperty.Register("ExportXray", typeof(bool), typeof(SolveOptionSets));
		public static readonly DependencyProperty ExportIFCProperty = DependencyProperty.Register("ExportIFC", typeof(bool), typeof(SolveOptionSets));
		public static readonly DependencyProperty ExportPDFProperty = DependencyProperty.Register("ExportPDF", typeof(bool), typeof(SolveOptionSets));
		public static readonly DependencyProperty IsQCTabSelectedProperty = DependencyProperty.Register("IsQCTabSelected", typeof(bool), typeof(SolveOptionSets));
		public static readonly DependencyProperty MirrorProperty = DependencyProperty.Register("Mirror", typeof(bool), typeof(SolveOptionSets));
		public static readonly DependencyProperty ExecuteRoutinesProperty = DependencyProperty.Register("ExecuteRoutines", typeof(bool), typeof(SolveOptionSets));

		/// <summary>
		/// OptGroups is the shared pool of groups that Window_Loaded hands to both InitializeGroups
		/// calls and to the QC view model. OptSetGroups holds the groups chosen on the option-set
		/// tab, and OptSetsGrouped is the tree built from them.
		/// </summary>
		public static readonly DependencyProperty OptGroupsProperty = DependencyProperty.Register("OptGroups", typeof(ObservableCollection<OptGroup>), typeof(SolveOptionSets));
		public static readonly DependencyProperty OptSetsProperty = DependencyProperty.Register("OptSets", typeof(ObservableCollection<OptSet>), typeof(SolveOptionSets));
		public static readonly DependencyProperty OptSetsGroupedProperty = DependencyProperty.Register("OptSetsGrouped", typeof(OptSetGroup), typeof(SolveOptionSets));
		public static readonly DependencyProperty OptSetGroupsProperty = DependencyProperty.Register("OptSetGroups", typeof(ObservableCollection<OptGroup>), typeof(SolveOptionSets));

		/// <summary>
		/// Parallel trio for the key-measures tab, holding the same kinds of data as OptSets,
		/// OptSetsGrouped and OptSetGroups. They are kept separate so that selections on one tab
		/// don't change the other.
		/// </summary>
		public static readonly DependencyProperty keyMeasuresOptSetsProperty = DependencyProperty.Register("keyMeasuresOptSets", typeof(ObservableCollection<OptSet>), typeof(SolveOptionSets));
		public static readonly DependencyProperty keyMeasuresOptSetsGroupedProperty = DependencyProperty.Register("keyMeasuresOptSetsGrouped", typeof(OptSetGroup), typeof(SolveOptionSets));
		public static readonly DependencyProperty keyMeasuresOptSetGroupsProperty = DependencyProperty.Register("keyMeasuresOptSetGroups", typeof(ObservableCollection<OptGroup>), typeof(SolveOptionSets));
		public static readonly DependencyProperty QCViewModelProperty = DependencyProperty.Register("QCViewModel", typeof(QcOptSets.ViewModels.SolveQcOptionSetsViewModel), typeof(SolveOptionSets));

		public static readonly DependencyProperty ProjectFilesProperty = DependencyProperty.Register("ProjectFiles", typeof(ObservableCollection<RevitProjectFile>), typeof(SolveOptionSets));

		/// <summary>
		/// SheetGroups holds the full sheet tree. SheetGroupsFiltered is rebuilt from it by
		/// UpdateFilteredUsedRefs, using the checked entries of SourceViewsFilter and
		/// UsedOptSetsFilter.
		/// </summary>
		public static readonly DependencyProperty SheetGroupsProperty = DependencyProperty.Register("SheetGroups", typeof(ObservableCollection<SheetSortGroup>), typeof(SolveOptionSets));
		public static readonly DependencyProperty SheetGroupsFilteredProperty = DependencyProperty.Register("SheetGroupsFiltered", typeof(ObservableCollection<SheetSortGroup>), typeof(SolveOptionSets));
		public static readonly DependencyProperty SourceViewsFilterProperty = DependencyProperty.Register("SourceViewsFilter", typeof(ObservableCollection<ViewModel>), typeof(SolveOptionSets));
		/// <summary>
		/// The two ShowAll flags register change callbacks that push the new value onto every entry
		/// of their filter list. The callbacks act only when IsUserCheck is true.
		/// </summary>
		public static readonly DependencyProperty ShowAllSourceViewsProperty = DependencyProperty.Register("ShowAllSourceViews", typeof(bool), typeof(SolveOptionSets), new FrameworkPropertyMetadata(OnShowAllSourceViewPropertyChanged));
		public static readonly DependencyProperty UsedOptSetsFilterProperty = DependencyProperty.Register("UsedOptSetsFilter", typeof(ObservableCollection<OptSet>), typeof(SolveOptionSets));
		public static readonly DependencyProperty ShowAllOptSetsProperty = DependencyProperty.Register("ShowAllOptSets", typeof(bool), typeof(SolveOptionSets), new FrameworkPropertyMetadata(OnShowAllOptSetsPropertyChanged));

		/// <summary>
		/// SolveOnServer and DispatchQueue go together: the server and priority commands first
		/// check that DispatchQueue names an existing folder, and Directory.Exists returns false
		/// for a null path.
		/// </summary>
		public static readonly DependencyProperty SolveOnServerProperty = DependencyProperty.Register("SolveOnServer", typeof(bool), typeof(SolveOptionSets));
		public static readonly DependencyProperty DispatchQueueProperty = DependencyProperty.Register("DispatchQueue", typeof(string), typeof(SolveOptionSets));
		/// <summary>
		/// JobPriority is derived from the PriorityHigh and PriorityLow checkboxes by the CheckHigh
		/// and CheckLow commands. It falls back to Normal whenever either of those commands is
		/// unavailable.
		/// </summary>
		public static DependencyProperty JobPriorityProperty = DependencyProperty.Register("JobPriority", typeof(JobPriority), typeof(SolveOptionSets));
		public static DependencyProperty PriorityHighProperty = DependencyProperty.Register("PriorityHigh", typeof(bool), typeof(SolveOptionSets));
		public static DependencyProperty PriorityLowProperty = DependencyProperty.Register("PriorityLow", typeof(bool), typeof(SolveOptionSets));
		/// <summary>
		/// IsCloudModelExportAvailable is maintained by the IsAuthorized setter and by
		/// SolveOnServerCommand_CanExecute. CloudModel is the user's choice and is read in
		/// CancelCommand_CanExecute.
		/// </summary>
		public static readonly DependencyProperty IsCloudModelExportAvailableProperty = DependencyProperty.Register("IsCloudModelExportAvailable", typeof(bool), typeof(SolveOptionSets));
		public static readonly DependencyProperty CloudModelProperty = DependencyProperty.Register("CloudModel", typeof(bool), typeof(SolveOptionSets));
		public static readonly DependencyProperty IsAuthorizedProperty = DependencyProperty.Register("IsAuthorized", typeof(bool), typeof(SolveOptionSets));

		public string ErrorMessage
		{
			set
			{
				this.SetValue(ErrorMessageProperty, (System.Object)value);
			}
			get
			{
				return (string)this.GetValue(ErrorMessageProperty);
			}
		}

		public GarbeRen.Common.Models.ProjectSettings ProjectSettings
		{
			set
			{
				this.SetValue(ProjectSettingsProperty, (System.Object)value);
			}
			get
			{
				return (GarbeRen.Common.Models.ProjectSettings)this.GetValue(ProjectSettingsProperty);
			}
		}

		public bool IsXrayInstalled
		{
			set
			{
				this.SetValue(IsXrayInstalledProperty, (System.Object)value);
			}
			get
			{
				return (bool)this.GetValue(IsXrayInstalledProperty);
			}
		}

		public bool ExportFBX
		{
			set
			{
				this.SetValue(ExportFBXProperty, (System.Object)value);
			}
			get
			{
				return (bool)this.GetValue(ExportFBXProperty);
			}
		}

		public bool ExportXray
		{
			set
			{
				this.SetValue(ExportXrayProperty, (System.Object)value);
			}
			get
			{
				return (bool)this.GetValue(ExportXrayProperty);
			}
		}

		public bool ExportIFC
		{
			set
			{
				this.SetValue(ExportIFCProperty, (System.Object)value);
			}
			get
			{
				return (bool)this.GetValue(ExportIFCProperty);
			}
		}

		public bool ExportPDF
		{
			set
			{
				this.SetValue(ExportPDFProperty, (System.Object)value);
			}
			get
			{
				return (bool)this.GetValue(ExportPDFProperty);
			}
		}

		public bool IsQCTabSelected
		{
			set
			{
				this.SetValue(IsQCTabSelectedProperty, (System.Object)value);
			}
			get
			{
				return (bool)this.GetValue(IsQCTabSelectedProperty);
			}
		}

		public bool Mirror
		{
			set
			{
				this.SetValue(MirrorProperty, (System.Object)value);
			}
			get
			{
				return (bool)this.GetValue(MirrorProperty);
			}
		}

		public bool ExecuteRoutines
		{
			set
			{
				this.SetValue(ExecuteRoutinesProperty, (System.Object)value);
			}
			get
			{
				return (bool)this.GetValue(ExecuteRoutinesProperty);
			}
		}

		public ObservableCollection<OptGroup> OptGroups
		{
			set
			{
				this.SetValue(OptGroupsProperty, (System.Object)value);
			}
			get
			{
				return (ObservableCollection<OptGroup>)this.GetValue(OptGroupsProperty);
			}
		}

		public ObservableCollection<OptSet> OptSets
		{
			set
			{
				this.SetValue(OptSetsProperty, (System.Object)value);
			}
			get
			{
				return (ObservableCollection<OptSet>)this.GetValue(OptSetsProperty);
			}
		}

		public OptSetGroup OptSetsGrouped
		{
			set
			{
				this.SetValue(OptSetsGroupedProperty, (System.Object)value);
			}
			get
			{
				return (OptSetGroup)this.GetValue(OptSetsGroupedProperty);
			}
		}

		public ObservableCollection<OptGroup> OptSetGroups
		{
			set
			{
				this.SetValue(OptSetGroupsProperty, (System.Object)value);
			}
			get
			{
				return (ObservableCollection<OptGroup>)this.GetValue(OptSetGroupsProperty);
			}
		}

		public ObservableCollection<OptSet> keyMeasuresOptSets
		{
			set
			{
				this.SetValue(keyMeasuresOptSetsProperty, (System.Object)value);
			}
			get
			{
				return (ObservableCollection<OptSet>)this.GetValue(keyMeasuresOptSetsProperty);
			}
		}

		public OptSetGroup keyMeasuresOptSetsGrouped
		{
			set
			{
				this.SetValue(keyMeasuresOptSetsGroupedProperty, (System.Object)value);
			}
			get
			{
				return (OptSetGroup)this.GetValue(keyMeasuresOptSetsGroupedProperty);
			}
		}

		public ObservableCollection<OptGroup> keyMeasuresOptSetGroups
		{
			set
			{
				this.SetValue(keyMeasuresOptSetGroupsProperty, (System.Object)value);
			}
			get
			{
				return (ObservableCollection<OptGroup>)this.GetValue(keyMeasuresOptSetGroupsProperty);
			}
		}

		public QcOptSets.ViewModels.SolveQcOptionSetsViewModel QCViewModel
		{
			set
			{
				this.SetValue(QCViewModelProperty, (System.Object)value);
			}
			get
			{
				return (QcOptSets.ViewModels.SolveQcOptionSetsViewModel)this.GetValue(QCViewModelProperty);
			}
		}

		public ObservableCollection<RevitProjectFile> ProjectFiles
		{
			set
			{
				this.SetValue(ProjectFilesProperty, (System.Object)value);
			}
			get
			{
				return (ObservableCollection<RevitProjectFile>)this.GetValue(ProjectFilesProperty);
			}
		}

		public ObservableCollection<SheetSortGroup> SheetGroups
		{
			set
			{
				this.SetValue(SheetGroupsProperty, (System.Object)value);
			}
			get
			{
				return (ObservableCollection<SheetSortGroup>)this.GetValue(SheetGroupsProperty);
			}
		}

		public ObservableCollection<SheetSortGroup> SheetGroupsFiltered
		{
			set
			{
				this.SetValue(SheetGroupsFilteredProperty, (System.Object)value);
			}
			get
			{
				return (ObservableCollection<SheetSortGroup>)this.GetValue(SheetGroupsFilteredProperty);
			}
		}

		public ObservableCollection<ViewModel> SourceViewsFilter
		{
			set
			{
				this.SetValue(SourceViewsFilterProperty, (System.Object)value);
			}
			get
			{
				return (ObservableCollection<ViewModel>)this.GetValue(SourceViewsFilterProperty);
			}
		}

		public bool ShowAllSourceViews
		{
			set
			{
				this.SetValue(ShowAllSourceViewsProperty, (System.Object)value);
			}
			get
			{
				return (bool)this.GetValue(ShowAllSourceViewsProperty);
			}
		}

		/// <summary>
		/// Runs when ShowAllSourceViews changes. With IsUserCheck true, the flag is lowered while
		/// every source-view entry gets the new value and the filtered tree is rebuilt, so nothing
		/// this cascade triggers can start it again; the flag is raised afterwards. When code
		/// changes ShowAllSourceViews with IsUserCheck false, as the constructor and
		/// UsedSourceView_Click do, only the checkbox state changes.
		/// </summary>
		private static void OnShowAllSourceViewPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
		{
			SolveOptionSets optionSets = (SolveOptionSets)d;
			if (optionSets.IsUserCheck)
			{
				optionSets.IsUserCheck = false;
				foreach (ViewModel vm in optionSets.SourceViewsFilter)
					vm.IsChecked = optionSets.ShowAllSourceViews;
				optionSets.UpdateFilteredUsedRefs();
				optionSets.IsUserCheck = true;
			}
		}

		public ObservableCollection<OptSet> UsedOptSetsFilter
		{
			set
			{
				this.SetValue(UsedOptSetsFilterProperty, (System.Object)value);
			}
			get
			{
				return (ObservableCollection<OptSet>)this.GetValue(UsedOptSetsFilterProperty);
			}
		}

		public bool ShowAllOptSets
		{
			set
			{
				this.SetValue(ShowAllOptSetsProperty, (System.Object)value);
			}
			get
			{
				return (bool)this.GetValue(ShowAllOptSetsProperty);
			}
		}

		/// <summary>
		/// Same pattern as the source-view callback, applied to the IsSelected state of each option
		/// set in UsedOptSetsFilter.
		/// </summary>
		private static void OnShowAllOptSetsPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
		{
			SolveOptionSets optionSets = (SolveOptionSets)d;
			if (optionSets.IsUserCheck)
			{
				optionSets.IsUserCheck = false;
				foreach (OptSet os in optionSets.UsedOptSetsFilter)
					os.IsSelected = optionSets.ShowAllOptSets;
				optionSets.UpdateFilteredUsedRefs();
				optionSets.IsUserCheck = true;
			}
		}

		public bool SolveOnServer
		{
			set
			{
				this.SetValue(SolveOnServerProperty, (System.Object)value);
			}
			get
			{
				return (bool)this.GetValue(SolveOnServerProperty);
			}
		}

		public string DispatchQueue
		{
			set
			{
				this.SetValue(DispatchQueueProperty, (System.Object)value);
			}
			get
			{
				return (string)this.GetValue(DispatchQueueProperty);
			}
		}

		public JobPriority JobPriority
		{
			set
			{
				this.SetValue(JobPriorityProperty, (System.Object)value);
			}
			get
			{
				return (JobPriority)this.GetValue(JobPriorityProperty);
			}
		}

		public bool PriorityHigh
		{
			set
			{
				this.SetValue(PriorityHighProperty, (System.Object)value);
			}
			get
			{
				return (bool)this.GetValue(PriorityHighProperty);
			}
		}

		public bool PriorityLow
		{
			set
			{
				this.SetValue(PriorityLowProperty, (System.Object)value);
			}
			get
			{
				return (bool)this.GetValue(PriorityLowProperty);
			}
		}

		public bool IsCloudModelExportAvailable
		{
			set
			{
				this.SetValue(IsCloudModelExportAvailableProperty, (System.Object)value);
			}
			get
			{
				return (bool)this.GetValue(IsCloudModelExportAvailableProperty);
			}
		}

		public bool CloudModel
		{
			set
			{
				this.SetValue(CloudModelProperty, (System.Object)value);
			}
			get
			{
				return (bool)this.GetValue(CloudModelProperty);
			}
		}

		public bool IsAuthorized
		{
			set
			{
				this.SetValue(IsAuthorizedProperty, (System.Object)value);
				// Setting true also makes cloud model export available, while setting false leaves
				// IsCloudModelExportAvailable unchanged. This happens only when code assigns
				// through this wrapper, as the constructor does.
				if (value)
					this.IsCloudModelExportAvailable = true;
			}
			get
			{
				return (bool)this.GetValue(IsAuthorizedProperty);
			}
		}

		/// <summary>
		/// Handles SelectionChanged for the tab control. Selectors inside the tabs also raise
		/// SelectionChanged, which bubbles up here, so only events whose Source and OriginalSource
		/// are the tab control itself are processed. isTabChangeProcessing drops any nested tab
		/// change that arrives while one is being handled.
		/// </summary>
		private void optSetsTabChanged(object sender, SelectionChangedEventArgs e)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "SolveOptionSets", "optSetsTabChanged"));
			if (e.Source != this.tabs || e.OriginalSource != this.tabs)
				return;
			if (isTabChangeProcessing) return;
			isTabChangeProcessing = true;
			try
			{
				// Recalculated on every tab change, not only when entering tab 3, so leaving the
				// QC tab turns the flag off again.
				this.IsQCTabSelected = this.tabs.SelectedIndex == 3;
				// On the first visit to tab 2, PCONTools is asked for the option sets that must be
				// resolved, and every key-measures entry with an equal Code is pre-selected. Later
				// visits keep whatever the user has changed since.
				if (this.tabs.SelectedIndex == 2)
				{
					if (!isInvokedDetermineOptionSetsToResolve)
					{
						IList<OptSet> lstDependentOptSets = PCONTools.InvokeDetermineOptionSetsToResolve(lspecFile, doc);
						foreach (OptSet os in this.keyMeasuresOptSets)
						{
							if (lstDependentOptSets.Any(rechecked => rechecked.Code == os.Code))
								os.IsSelected = true;
						}

						// Set only after the lookup and pre-selection finish, so if
						// InvokeDetermineOptionSetsToResolve throws, the next visit to the tab
						// tries again.
						this.isInvokedDetermineOptionSetsToResolve = true;
					}

					// Runs on every visit to tab 2. If nothing is selected, for example because no
					// returned code matched, the user is warned, but the tab still opens.
					bool anyOptSetsAvailable = this.keyMeasuresOptSets.Any(x => x.IsSelected);

					if (!anyOptSetsAvailable)
						MessageBox.Show("There are no option sets available to resolve.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation);
				}
			}
			catch (Exception ex)
			{
				// Any exception from the lookup or the pre-selection ends up here and is shown as
				// this warning; the exception itself isn't logged.
				MessageBox.Show("There are no option sets available to resolve. Please ensure you have the latest version of Pipeline Connect for Revit installed for this feature to work properly.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation);
			}
			finally
			{
				// Released in finally so that an exception can't leave later tab changes ignored.
				isTabChangeProcessing = false;
			}
		}

		/// <summary>
		/// Guard for the ShowAll change callbacks. True means a change came from the user and
		/// should cascade to the filter entries; code that sets a ShowAll flag only to mirror the
		/// entries lowers it first.
		/// </summary>
		private bool IsUserCheck;
		private bool isTabChangeProcessing;
		/// <summary>
		/// Path read by Window_Loaded and by the key-measures lookup. This class never assigns it,
		/// so the creator of the window must set it before the window loads.
		/// </summary>
		public string lspecFile;
		public Autodesk.Revit.DB.Document doc;
		/// <summary>
		/// Makes the key-measures pre-selection run only once per window.
		/// </summary>
		private bool isInvokedDetermineOptionSetsToResolve;

		public SolveOptionSets(Autodesk.Revit.DB.Document _doc)
		{
			this.IsUserCheck = true;
			this.isTabChangeProcessing = false;
			this.isInvokedDetermineOptionSetsToResolve = false;
			this.InitializeComponent();
			this.doc = _doc;
			// Each collection the XAML binds to, except OptSets, is created empty here so handlers
			// can enumerate it before it is filled. OptSets stays null until assigned from
			// outside, and ReloadOptSets, SelectUsed_Click and OkCommand_CanExecute all enumerate
			// it.
			this.OptGroups = new ObservableCollection<OptGroup>();
			this.OptSetGroups = new ObservableCollection<OptGroup>();
			this.OptSetsGrouped = new OptSetGroup();
			this.keyMeasuresOptSetGroups = new ObservableCollection<OptGroup>();
			this.keyMeasuresOptSetsGrouped = new OptSetGroup();
			this.keyMeasuresOptSets = new ObservableCollection<OptSet>();
			this.ProjectFiles = new ObservableCollection<RevitProjectFile>();
			this.SheetGroups = new ObservableCollection<SheetSortGroup>();
			this.SheetGroupsFiltered = new ObservableCollection<SheetSortGroup>();
			this.SourceViewsFilter = new ObservableCollection<ViewModel>();
			this.UsedOptSetsFilter = new ObservableCollection<OptSet>();

			this.IsXrayInstalled = SettingTools.IsXrayInstalled();
			// Authorized means a token is currently held; through the IsAuthorized setter this
			// also enables cloud model export.
			this.IsAuthorized = TokenHandler.CurrentToken != null;

			// The routine check reads its own path from the document rather than from the
			// lspecFile field, which is still null while the constructor runs, since object
			// initialisers run only after it.
			string _lspecFile = GarbeRenDefaults.GetGarbeRenXML(doc);
			bool anyRoutines = false;
			// The solve-routines checkbox is enabled as soon as one enabled routine is found. With
			// no routines, or none enabled, it stays disabled.
			foreach (RevitSolveRoutine rr in SettingTools.GetSolveRoutines(_lspecFile))
			{
				if (rr.IsEnabled)
				{
					anyRoutines = true;
					break;
				}
			}
			this.cbSolveRoutines.IsEnabled = anyRoutines;
			this.ErrorMessage = "";
			// IsUserCheck is lowered so that turning both ShowAll flags on from their default
			// false doesn't run the cascading callbacks while the filter lists are still empty.
			// Both checkboxes start checked.
			this.IsUserCheck = false;
			this.ShowAllSourceViews = true;
			this.ShowAllOptSets = true;
			this.IsUserCheck = true;
			this.JobPriority = GarbeRen.Common.JobPriority.Normal;

			// Binds the XAML to this window's own properties and commands.
			this.DataContext = this;
		}

		private void Window_Loaded(object sender, RoutedEventArgs e)
		{
			// Both group trees are initialised from the same OptGroups pool, and the QC view model
			// receives that pool too, so all three tabs draw on one set of groups. lspecFile must
			// already be set when this runs.
			SolveOptionSetsSelectionTools.InitializeGroups(this.lspecFile, this.OptGroups, this.OptSetsGrouped, this.OptSetGroups);
			SolveOptionSetsSelectionTools.InitializeGroups(this.lspecFile, this.OptGroups, this.keyMeasuresOptSetsGrouped, this.keyMeasuresOptSetGroups);

			// Initialize QC ViewModel
			this.QCViewModel = new QcOptSets.ViewModels.SolveQcOptionSetsViewModel(
				this.lspecFile, 
				this.OptGroups, 
				new QcOptSets.Services.GarbeRenXmlQcOptionSetDataService(this.lspecFile));
			
			// Restore saved QC selections
			string userFile = GarbeRenDefaults.GetLspecfileUser(this.lspecFile);
			// Saved QC selections are matched to the view model's items by Code, and only the
			// first matching item is selected. Codes that no longer exist are logged at debug
			// level and skipped. For example, saved codes A and B with only A present selects A
			// and logs B.
			List<OptSet> savedSels = GarbeRenXml.GetUserQcOptSetSels(userFile);
			foreach (OptSet sel in savedSels)
			{
				IEnumerable<QcOptionSetItem> matching = this.QCViewModel.QcOptSets.Where(qcItem => qcItem.Code == sel.Code);
				if (matching.Any())
					matching.First().IsSelected = true;
				else
					Logger.LogDebug(string.Format("{0}.Window_Loaded — saved QC selection '{1}' no longer exists, skipping",
						"SolveOptionSets", sel.Code));
			}
		}

		private void OptSetGroupClickCommand_Execute(OptSetGroup osg)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "SolveOptionSets", "OptSetGroupClickCommand_Execute"));
			// Delegates the toggle for the clicked group's option sets to
			// SolveOptionSetsSelectionTools.
			SolveOptionSetsSelectionTools.ToggleSelectionForOptSetGroup(osg);
		}

		private void OptSetGroup_SelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			// Changing the chosen groups rebuilds that tab's tree; these three handlers serve the
			// option-set, key-measures and QC tabs in turn.
			this.ReloadOptSets();
		}

		private void KeyMeasuresOptSetGroup_SelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			this.ReloadOptSetsKeyMeasures();
		}

		private void QcOptSetGroup_SelectionChanged(object sender, SelectionChangedEventArgs e)
		{
			this.ReloadOptSetsQC();
		}

		private void ReloadOptSets()
		{
			Logger.LogDebug(string.Format("{0}.{1}", "SolveOptionSets", "ReloadOptSets"));
			this.RebuildOptSetTree(this.OptSetsGrouped, this.OptSetGroups, this.OptSets);
		}

		private void ReloadOptSetsKeyMeasures()
		{
			Logger.LogDebug(string.Format("{0}.{1}", "SolveOptionSets", "ReloadOptSetsKeyMeasures"));
			this.RebuildOptSetTree(this.keyMeasuresOptSetsGrouped, this.keyMeasuresOptSetGroups, this.keyMeasuresOptSets);
		}

		private void ReloadOptSetsQC()
		{
			Logger.LogDebug(string.Format("{0}.{1}", "SolveOptionSets", "ReloadOptSetsQC"));
			// The QC view model is created in Window_Loaded, so a selection change that arrives
			// before then is ignored.
			if (this.QCViewModel != null)
				this.QCViewModel.RebuildTree();
		}

		private void RebuildOptSetTree(
			OptSetGroup group,
			System.Collections.ObjectModel.ObservableCollection<OptGroup> groups,
			System.Collections.ObjectModel.ObservableCollection<OptSet> optSets)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "SolveOptionSets", "RebuildOptSetTree"));
			// The builder receives new lists made from the current option sets and groups rather
			// than the observable collections themselves.
			group.BuildOptSetTree(optSets.ToList(), groups.ToList(), false);
		}

		/// <summary>
		/// Rebuilds SheetGroupsFiltered in three passes. First it gathers, without duplicates, the
		/// option-set codes of every view currently selected in the old filtered tree; this has to
		/// happen before that tree is replaced. Next it copies SheetGroups, keeping only views that
		/// pass both filters and dropping any sheet, subsort or group left empty. Last it reselects
		/// the kept views by code.
		/// </summary>
		public void UpdateFilteredUsedRefs()
		{
			Logger.LogDebug(string.Format("{0}.{1}", "SolveOptionSets", "UpdateFilteredUsedRefs"));
			List<OptSet> lstUsedOptSets = new List<OptSet>();
			foreach (SheetSortGroup ssg in this.SheetGroupsFiltered)
			{
				foreach (SheetSubsortGroup sssg in ssg.SheetSubsorts)
				{
					foreach (ViewSheetModel vsm in sssg.Sheets)
					{
						foreach (ViewModel sv in vsm.Views)
						{
							if (sv.IsSelected)
							{
								// Codes are compared lower-cased, so views coded 'A1' and 'a1' add
								// one entry, and the first spelling is kept.
								var results = from p in lstUsedOptSets where p.Code.ToLower() == sv.OptSetCode.ToLower() select p;
								if (results.Count() < 1)
									lstUsedOptSets.Add(new OptSet(sv.OptSetCode, ""));
							}
						}
					}
				}
			}

			var lstSheetSortGroup = new List<SheetSortGroup>();
			foreach (SheetSortGroup ssg in this.SheetGroups)
			{
				SheetSortGroup ssgTmp = new SheetSortGroup(ssg.Name);
				foreach (SheetSubsortGroup sssg in ssg.SheetSubsorts)
				{
					SheetSubsortGroup sssgTmp = new SheetSubsortGroup(sssg.Name);
					sssgTmp.IsExpanded = true;
					foreach (ViewSheetModel vs in sssg.Sheets)
					{
						// New sheet and view objects are built rather than reused, so selection
						// and expansion in the filtered tree stay separate from SheetGroups.
						// Sheets and subsorts start expanded.
						ViewSheetModel vsm = new ViewSheetModel(vs.ViewSheet);
						vsm.Name = vs.Name;
						vsm.IsExpanded = true;
						foreach (ViewModel sv in vs.Views)
						{
							// A view is kept only if its source view name is checked in
							// SourceViewsFilter and its option-set code is selected in
							// UsedOptSetsFilter. Both lookups ignore case.
							var views = from p in this.SourceViewsFilter where (p.IsChecked == true && p.SourceViewName.ToLower() == sv.SourceViewName.ToLower()) select p;
							if (views.Count() > 0)
							{
								var optSets = from os in this.UsedOptSetsFilter where (os.IsSelected == true && os.Code.ToLower() == sv.OptSetCode.ToLower()) select os;
								if (optSets.Count() > 0)
								{
									ViewModel vTmp = new ViewModel(sv.View);
									vTmp.OptSetCode = sv.OptSetCode;
									vTmp.SourceViewName = sv.SourceViewName;
									vTmp.ViewTitle = sv.ViewTitle;
									vsm.Views.Add(vTmp);
								}
							}
						}
						if (vsm.Views.Count > 0)
							sssgTmp.Sheets.Add(vsm);
					}
					if (sssgTmp.Sheets.Count > 0)
						ssgTmp.SheetSubsorts.Add(sssgTmp);
				}
				if (ssgTmp.SheetSubsorts.Count > 0)
				{
					// Only the subsorts are sorted, by name; groups and sheets keep the order they
					// have in SheetGroups.
					ssgTmp.SheetSubsorts = new ObservableCollection<SheetSubsortGroup>(ssgTmp.SheetSubsorts.OrderBy(sssgTmp => sssgTmp.Name).ToList());
					lstSheetSortGroup.Add(ssgTmp);
				}
			}

			// A new collection is assigned rather than the old one edited, so bindings see the
			// whole filtered tree replaced at once.
			this.SheetGroupsFiltered = new ObservableCollection<SheetSortGroup>(lstSheetSortGroup);

			// Update selected states
			foreach (SheetSortGroup ssgTmp in this.SheetGroupsFiltered)
			{
				foreach (SheetSubsortGroup sssgTmp in ssgTmp.SheetSubsorts)
				{
					foreach (ViewSheetModel vsmTmp in sssgTmp.Sheets)
					{
						foreach (ViewModel substTmp in vsmTmp.Views)
						{
							// Selection is restored by option-set code, not by view. If one view
							// with code X was selected before, every view with code X that
							// survives the filter is selected afterwards. For example, selecting X
							// on sheet 1 and then refiltering also selects X on sheet 2.
							var selectedOptSets = from ost in lstUsedOptSets where ost.Code.ToLower() == substTmp.OptSetCode.ToLower() select ost;
							if (selectedOptSets.Count() > 0)
								substTmp.IsSelected = true;
						}
					}
				}
			}
		}

		/// <summary>
		/// After a used-option-set entry is clicked, the filtered tree is rebuilt and
		/// ShowAllOptSets is set true only if every entry is selected, which includes an empty
		/// list. IsUserCheck is lowered meanwhile, so setting the flag doesn't push its value back
		/// onto the entries.
		/// </summary>
		private void UsedOptSets_Click(object sender, RoutedEventArgs e)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "SolveOptionSets", "UsedOptSets_Click"));
			this.UpdateFilteredUsedRefs();
			this.IsUserCheck = false;
			foreach (OptSet os in this.UsedOptSetsFilter)
			{
				if (os.IsSelected == false)
				{
					this.ShowAllOptSets = false;
					this.IsUserCheck = true;
					return;
				}
			}
			this.ShowAllOptSets = true;
			this.IsUserCheck = true;
		}

		/// <summary>
		/// Same as UsedOptSets_Click, for the source-view entries and ShowAllSourceViews.
		/// </summary>
		private void UsedSourceView_Click(object sender, RoutedEventArgs e)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "SolveOptionSets", "UsedSourceView_Click"));
			this.UpdateFilteredUsedRefs();
			this.IsUserCheck = false;
			foreach (ViewModel vm in this.SourceViewsFilter)
			{
				if (vm.IsChecked == false)
				{
					this.ShowAllSourceViews = false;
					this.IsUserCheck = true;
					return;
				}
			}
			this.ShowAllSourceViews = true;
			this.IsUserCheck = true;
		}

		/// <summary>
		/// Clears every selection in OptSets first. It then selects each option set whose Code
		/// exactly matches, case included, one reported as used in the document by ProjectTools.
		/// </summary>
		private void SelectUsed_Click(object sender, RoutedEventArgs e)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "SolveOptionSets", "SelectUsed_Click"));
			foreach (OptSet os in this.OptSets)
				os.IsSelected = false;

			var usedOptSets = ProjectTools.GetUsedOptSets(this.doc);
			foreach (OptSet os in this.OptSets)
			{
				var results = from ost in usedOptSets where ost.Code == os.Code select ost;
				if (results.Count() > 0)
					os.IsSelected = true;
			}
		}

		#region OK Button Command

		public ICommand OkCommand
		{
			// Each read of a command property builds a new RelayCommand; every command below
			// follows the same pattern.
			get { return new RelayCommand(new Action<object>(this.OkCommand_Execute), new Predicate<object>(this.OkCommand_CanExecute)); }
		}

		/// <summary>
		/// OK first needs at least one checked project file, then something to solve on the current
		/// tab. Tabs 0 and 2 need an option set that is both enabled and selected; tab 3 needs at
		/// least one selected QC option set and no remote-solve block; any other tab needs a
		/// selected view in the filtered sheet tree. For example, on tab 0 with one selected but
		/// disabled option set, this returns false.
		/// </summary>
		private bool OkCommand_CanExecute(object? obj)
		{
			bool anyXRefsEnabled = false;
			foreach (RevitProjectFile rpf in this.ProjectFiles)
			{
				if (rpf.IsChecked)
				{
					anyXRefsEnabled = true;
					break;
				}
			}

			if (!anyXRefsEnabled)
				return false;

			if (this.tabs.SelectedIndex == 0)
			{
				foreach (OptSet os in this.OptSets)
				{
					if (os.IsEnabled && os.IsSelected)
						return true;
				}
				return false;
			}
			else if (this.tabs.SelectedIndex == 2)
			{
				foreach (OptSet os in this.keyMeasuresOptSets)
				{
					if (os.IsEnabled && os.IsSelected)
						return true;
				}
				return false;
			}
			else if (this.tabs.SelectedIndex == 3)
			{
				// A non-null message means the QC job can't go to the remote queue.
				// CancelCommand_CanExecute puts the same message into ErrorMessage.
				string remoteQcBlockMessage = this.QcRemoteSolveBlockingMessage();
				if (remoteQcBlockMessage != null)
					return false;

				if (this.QCViewModel != null && this.QCViewModel.GetSelectedQcOptSets().Count > 0)
					return true;

				return false;
			}
			else
			{
				foreach (SheetSortGroup ssg in this.SheetGroupsFiltered)
				{
					foreach (SheetSubsortGroup sssg in ssg.SheetSubsorts)
					{
						foreach (ViewSheetModel vsm in sssg.Sheets)
						{
							foreach (ViewModel sv in vsm.Views)
							{
								if (sv.IsSelected)
									return true;
							}
						}
					}
				}
				return false;
			}
		}

		private void OkCommand_Execute(object? obj)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "SolveOptionSets", "OkCommand_Execute"));
			// Setting DialogResult is valid only on a window shown with ShowDialog; it closes that
			// window and makes ShowDialog return true.
			this.DialogResult = true;
			this.Close();
		}

		#endregion

		#region Cancel Button Command

		public ICommand CancelCommand
		{
			get { return new RelayCommand(new Action<object>(this.CancelCommand_Execute), new Predicate<object>(this.CancelCommand_CanExecute)); }
		}

		/// <summary>
		/// Always allows Cancel, but also refreshes ErrorMessage each time its availability is
		/// evaluated. The message is cleared, then set when a cloud model is to be solved on the
		/// server and no server in the dispatch queue is authorised. Any QC remote-solve message
		/// then overwrites it, so the QC message wins when both apply.
		/// </summary>
		bool CancelCommand_CanExecute(object? obj)
		{
			this.ErrorMessage = "";
			if (Directory.Exists(this.DispatchQueue))
			{
				DirectoryInfo diDispatchQueue = new DirectoryInfo(this.DispatchQueue);
				if (this.SolveOnServer && this.CloudModel && !Server.AreAnyServersAuthorized(diDispatchQueue))
					this.ErrorMessage = "GarbeRen Remote Requires Autodesk Doc’s Authorization";
			}

			string remoteQcBlockMessage = this.QcRemoteSolveBlockingMessage();
			if (remoteQcBlockMessage != null)
				this.ErrorMessage = remoteQcBlockMessage;

			return true;
		}

		/// <summary>
		/// Returns null when nothing blocks a QC remote solve: when not solving on the server, when
		/// not on tab 3, or when the dispatch queue folder doesn't exist. Otherwise every server in
		/// the queue must report QC option set support. An empty queue, or none supporting it,
		/// gives the first message, and a mix gives the second. For example, servers [QC, QC]
		/// return null and [QC, no-QC] return the second message.
		/// </summary>
		private string QcRemoteSolveBlockingMessage()
		{
			if (!this.SolveOnServer || this.tabs.SelectedIndex != 3)
				return null;
			if (!Directory.Exists(this.DispatchQueue))
				return null;
			DirectoryInfo diDispatchQueue = new DirectoryInfo(this.DispatchQueue);
			System.Collections.Generic.List<Server> servers = Server.GetServers(diDispatchQueue);
			if (!servers.Any(s => s.HasQcOptionSets))
				return "QC Remote Solve requires a running GarbeRen Remote server with QC Option Set support";
			if (servers.Any(s => !s.HasQcOptionSets))
				return "QC Remote Solve is unavailable: a GarbeRen Remote server without QC Option Set support is running in the dispatch queue and could pick up the QC job. Update or stop that server first.";
			return null;
		}

		void CancelCommand_Execute(object? obj)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "SolveOptionSets", "CancelCommand_Execute"));
			// Closes without setting DialogResult.
			this.Close();
		}

		#endregion

		#region AddOptSetGroup Button Command

		public ICommand AddOptSetGroupCommand
		{
			get { return new RelayCommand(new Action<object>(this.AddOptSetGroupCommand_Execute), new Predicate<object>(this.AddOptSetGroupCommand_CanExecute)); }
		}

		bool AddOptSetGroupCommand_CanExecute(object? obj)
		{
			// Whether a group can be added or removed is decided by SolveOptionSetsSelectionTools
			// from the pool and the chosen groups.
			return SolveOptionSetsSelectionTools.IsAddOptSetGroupAvailable(this.OptGroups, this.OptSetGroups);
		}

		void AddOptSetGroupCommand_Execute(object? obj)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "SolveOptionSets", "AddOptSetGroupCommand_Execute"));
			SolveOptionSetsSelectionTools.AddOptSetGroup(this.OptGroups, this.OptSetGroups);
		}

		#endregion

		#region RemoveOptSetGroup Button Command

		public ICommand RemoveOptSetGroupCommand
		{
			get { return new RelayCommand(new Action<object>(this.RemoveOptSetGroupCommand_Execute), new Predicate<object>(this.RemoveOptSetGroupCommand_CanExecute)); }
		}

		bool RemoveOptSetGroupCommand_CanExecute(object? obj)
		{
			return SolveOptionSetsSelectionTools.IsRemoveOptSetGroupAvailable(this.OptSetGroups);
		}

		void RemoveOptSetGroupCommand_Execute(object? obj)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "SolveOptionSets", "RemoveOptSetGroupCommand_Execute"));
			// ReloadOptSets is passed in so the option-set tree can be rebuilt after a removal.
			SolveOptionSetsSelectionTools.RemoveOptSetGroup(this.OptSetGroups, this.ReloadOptSets);
		}

		#endregion

		#region OptSetGroupClick Command

		public ICommand OptSetGroupClickCommand
		{
			// The parameter is cast straight to OptSetGroup, so the XAML must pass one. CheckAll
			// and the commands after it test the type instead and ignore anything else.
			get { return new RelayCommand(new Action<object>(a0 => this.OptSetGroupClickCommand_Execute((OptSetGroup)a0)), new Predicate<object>(this.OptSetGroupClickCommand_CanExecute)); }
		}

		bool OptSetGroupClickCommand_CanExecute(object? obj)
		{
			return true;
		}

		#endregion

		#region CheckAll Command

		public ICommand CheckAllCommand
		{
			get { return new RelayCommand(new Action<object>(this.CheckAllCommand_Execute), new Predicate<object>(this.CheckAllCommand_CanExecute)); }
		}

		bool CheckAllCommand_CanExecute(object? obj)
		{
			return true;
		}

		void CheckAllCommand_Execute(object? obj)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "SolveOptionSets", "CheckAllCommand_Execute"));
			// Only an OptSetGroup parameter has an effect; anything else, null included, is
			// ignored.
			if (obj is OptSetGroup)
			{
				OptSetGroup osg = (OptSetGroup)obj;
				SolveOptionSetsSelectionTools.SetSelectionForOptSetGroup(osg, true);
			}
		}

		#endregion

		#region UncheckAll Command

		public ICommand UncheckAllCommand
		{
			get { return new RelayCommand(new Action<object>(this.UncheckAllCommand_Execute), new Predicate<object>(this.UncheckAllCommand_CanExecute)); }
		}

		bool UncheckAllCommand_CanExecute(object? obj)
		{
			return true;
		}

		void UncheckAllCommand_Execute(object? obj)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "SolveOptionSets", "UncheckAllCommand_Execute"));
			if (obj is OptSetGroup)
			{
				OptSetGroup osg = (OptSetGroup)obj;
				SolveOptionSetsSelectionTools.SetSelectionForOptSetGroup(osg, false);
			}
		}

		#endregion

		#region ExpandAll Command

		public ICommand ExpandAllCommand
		{
			get { return new RelayCommand(new Action<object>(this.ExpandAllCommand_Execute), new Predicate<object>(this.ExpandAllCommand_CanExecute)); }
		}

		bool ExpandAllCommand_CanExecute(object? obj)
		{
			return true;
		}

		void ExpandAllCommand_Execute(object? obj)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "SolveOptionSets", "ExpandAllCommand_Execute"));
			if (obj is OptSetGroup)
			{
				OptSetGroup osg = (OptSetGroup)obj;
				// Expand and collapse hand the requested state for the given group to
				// SolveOptionSetsSelectionTools.
				SolveOptionSetsSelectionTools.SetExpandStateForOptSetGroup(osg, true);
			}
		}

		#endregion

		#region CollapseAll Command

		public ICommand CollapseAllCommand
		{
			get { return new RelayCommand(new Action<object>(this.CollapseAllCommand_Execute), new Predicate<object>(this.CollapseAllCommand_CanExecute)); }
		}

		bool CollapseAllCommand_CanExecute(object? obj)
		{
			return true;
		}

		void CollapseAllCommand_Execute(object? obj)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "SolveOptionSets", "CollapseAllCommand_Execute"));
			if (obj is OptSetGroup)
			{
				OptSetGroup osg = (OptSetGroup)obj;
				SolveOptionSetsSelectionTools.SetExpandStateForOptSetGroup(osg, false);
			}
		}

		#endregion

		#region AddKeyMeasuresOptSetGroup Button Command

		public ICommand AddKeyMeasuresOptSetGroupCommand
		{
			get { return new RelayCommand(new Action<object>(this.AddKeyMeasuresOptSetGroupCommand_Execute), new Predicate<object>(this.AddKeyMeasuresOptSetGroupCommand_CanExecute)); }
		}

		bool AddKeyMeasuresOptSetGroupCommand_CanExecute(object? obj)
		{
			// The key-measures group commands mirror the option-set ones: they draw from the same
			// OptGroups pool but edit keyMeasuresOptSetGroups.
			return SolveOptionSetsSelectionTools.IsAddOptSetGroupAvailable(this.OptGroups, this.keyMeasuresOptSetGroups);
		}

		void AddKeyMeasuresOptSetGroupCommand_Execute(object? obj)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "SolveOptionSets", "AddKeyMeasuresOptSetGroupCommand_Execute"));
			SolveOptionSetsSelectionTools.AddOptSetGroup(this.OptGroups, this.keyMeasuresOptSetGroups);
		}

		#endregion

		#region RemoveKeyMeasuresOptSetGroup Button Command

		public ICommand RemoveKeyMeasuresOptSetGroupCommand
		{
			get { return new RelayCommand(new Action<object>(this.RemoveKeyMeasuresOptSetGroupCommand_Execute), new Predicate<object>(this.RemoveKeyMeasuresOptSetGroupCommand_CanExecute)); }
		}

		bool RemoveKeyMeasuresOptSetGroupCommand_CanExecute(object? obj)
		{
			return SolveOptionSetsSelectionTools.IsRemoveOptSetGroupAvailable(this.keyMeasuresOptSetGroups);
		}

		void RemoveKeyMeasuresOptSetGroupCommand_Execute(object? obj)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "SolveOptionSets", "RemoveKeyMeasuresOptSetGroupCommand_Execute"));
			// After removal this rebuilds the key-measures tree, not the option-set one.
			SolveOptionSetsSelectionTools.RemoveOptSetGroup(this.keyMeasuresOptSetGroups, this.ReloadOptSetsKeyMeasures);
		}

		#endregion

		#region CheckAllProjectFiles Command

		public ICommand CheckAllProjectFilesCommand
		{
			get { return new RelayCommand(new Action<object>(this.CheckAllProjectFilesCommand_Execute), new Predicate<object>(this.CheckAllProjectFilesCommand_CanExecute)); }
		}

		bool CheckAllProjectFilesCommand_CanExecute(object? obj)
		{
			return true;
		}

		void CheckAllProjectFilesCommand_Execute(object? obj)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "SolveOptionSets", "CheckAllProjectFilesCommand_Execute"));
			// Only enabled project files get checked. UncheckAll below clears every file, enabled
			// or not, so disabled files can be unchecked here but never checked.
			foreach (RevitProjectFile rpf in this.ProjectFiles)
			{
				if (rpf.IsEnabled)
					rpf.IsChecked = true;
			}
		}

		#endregion

		#region UncheckAllProjectFiles Command

		public ICommand UncheckAllProjectFilesCommand
		{
			get { return new RelayCommand(new Action<object>(this.UncheckAllProjectFilesCommand_Execute), new Predicate<object>(this.UncheckAllProjectFilesCommand_CanExecute)); }
		}

		bool UncheckAllProjectFilesCommand_CanExecute(object? obj)
		{
			return true;
		}

		void UncheckAllProjectFilesCommand_Execute(object? obj)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "SolveOptionSets", "UncheckAllProjectFilesCommand_Execute"));
			foreach (RevitProjectFile rpf in this.ProjectFiles)
				rpf.IsChecked = false;
		}

		#endregion

		#region CheckAllUsed Command

		public ICommand CheckAllUsedCommand
		{
			get { return new RelayCommand(new Action<object>(this.CheckAllUsedCommand_Execute), new Predicate<object>(this.CheckAllUsedCommand_CanExecute)); }
		}

		bool CheckAllUsedCommand_CanExecute(object? obj)
		{
			return true;
		}

		void CheckAllUsedCommand_Execute(object? obj)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "SolveOptionSets", "CheckAllUsedCommand_Execute"));
			// Acts only on SheetGroupsFiltered. Because UpdateFilteredUsedRefs rebuilds that tree,
			// these selections survive a refilter only through the option-set codes it restores.
			foreach (SheetSortGroup ssg in this.SheetGroupsFiltered)
			{
				ssg.IsSelected = true;
				ssg.SelAllSets(true);
			}
		}

		#endregion

		#region UncheckAllUsed Command

		public ICommand UncheckAllUsedCommand
		{
			get { return new RelayCommand(new Action<object>(this.UncheckAllUsedCommand_Execute), new Predicate<object>(this.UncheckAllUsedCommand_CanExecute)); }
		}

		bool UncheckAllUsedCommand_CanExecute(object? obj)
		{
			return true;
		}

		void UncheckAllUsedCommand_Execute(object? obj)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "SolveOptionSets", "UncheckAllUsedCommand_Execute"));
			foreach (SheetSortGroup ssg in this.SheetGroupsFiltered)
			{
				ssg.IsSelected = false;
				ssg.SelAllSets(false);
			}
		}

		#endregion

		#region ExpandAllUsed Command

		public ICommand ExpandAllUsedCommand
		{
			get { return new RelayCommand(new Action<object>(this.ExpandAllUsedCommand_Execute), new Predicate<object>(this.ExpandAllUsedCommand_CanExecute)); }
		}

		bool ExpandAllUsedCommand_CanExecute(object? obj)
		{
			return true;
		}

		void ExpandAllUsedCommand_Execute(object? obj)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "SolveOptionSets", "ExpandAllUsedCommand_Execute"));
			// Expands all three levels; ExpandAllSheets further down touches only the sheet level.
			foreach (SheetSortGroup ssg in this.SheetGroupsFiltered)
			{
				ssg.IsExpanded = true;
				foreach (SheetSubsortGroup sssg in ssg.SheetSubsorts)
				{
					sssg.IsExpanded = true;
					foreach (ViewSheetModel vsm in sssg.Sheets)
						vsm.IsExpanded = true;
				}
			}
		}

		#endregion

		#region CollapseAllUsed Command

		public ICommand CollapseAllUsedCommand
		{
			get { return new RelayCommand(new Action<object>(this.CollapseAllUsedCommand_Execute), new Predicate<object>(this.CollapseAllUsedCommand_CanExecute)); }
		}

		bool CollapseAllUsedCommand_CanExecute(object? obj)
		{
			return true;
		}

		void CollapseAllUsedCommand_Execute(object? obj)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "SolveOptionSets", "CollapseAllUsedCommand_Execute"));
			foreach (SheetSortGroup ssg in this.SheetGroupsFiltered)
			{
				ssg.IsExpanded = false;
				foreach (SheetSubsortGroup sssg in ssg.SheetSubsorts)
				{
					sssg.IsExpanded = false;
					foreach (ViewSheetModel vsm in sssg.Sheets)
						vsm.IsExpanded = false;
				}
			}
		}

		#endregion

		#region UsedRefSheetClick Command

		public ICommand UsedRefSheetClickCommand
		{
			get { return new RelayCommand(new Action<object>(a0 => this.UsedRefSheetClickCommand_Execute((ViewSheetModel)a0)), new Predicate<object>(this.UsedRefSheetClickCommand_CanExecute)); }
		}

		bool UsedRefSheetClickCommand_CanExecute(object? obj)
		{
			return true;
		}

		void UsedRefSheetClickCommand_Execute(ViewSheetModel vsm)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "SolveOptionSets", "UsedRefSheetClickCommand_Execute"));
			// Pushes the clicked sheet's current IsSelected state down through SelAllSets. The
			// parameter is cast to ViewSheetModel, so the XAML must pass one.
			if (vsm.IsSelected == true)
				vsm.SelAllSets(true);
			else
				vsm.SelAllSets(false);
		}

		#endregion

		#region UsedRefSubsortClick Command

		public ICommand UsedRefSubsortClickCommand
		{
			get { return new RelayCommand(new Action<object>(a0 => this.UsedRefSubsortClickCommand_Execute((SheetSubsortGroup)a0)), new Predicate<object>(this.UsedRefSubsortClickCommand_CanExecute)); }
		}

		bool UsedRefSubsortClickCommand_CanExecute(object? obj)
		{
			return true;
		}

		void UsedRefSubsortClickCommand_Execute(SheetSubsortGroup sssg)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "SolveOptionSets", "UsedRefSubsortClickCommand_Execute"));
			// Same as the sheet click, for a subsort node cast from the parameter.
			if (sssg.IsSelected == true)
				sssg.SelAllSets(true);
			else
				sssg.SelAllSets(false);
		}

		#endregion

		#region UsedRefSortClick Command

		public ICommand UsedRefSortClickCommand
		{
			get { return new RelayCommand(new Action<object>(a0 => this.UsedRefSortClickCommand_Execute((SheetSortGroup)a0)), new Predicate<object>(this.UsedRefSortClickCommand_CanExecute)); }
		}

		bool UsedRefSortClickCommand_CanExecute(object? obj)
		{
			return true;
		}

		void UsedRefSortClickCommand_Execute(SheetSortGroup ssg)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "SolveOptionSets", "UsedRefSortClickCommand_Execute"));
			// Same again, for a top-level sort group.
			if (ssg.IsSelected == true)
				ssg.SelAllSets(true);
			else
				ssg.SelAllSets(false);
		}

		#endregion

		#region ExpandAllSheets Command

		public ICommand ExpandAllSheetsCommand
		{
			get { return new RelayCommand(new Action<object>(this.ExpandAllSheetsCommand_Execute), new Predicate<object>(this.ExpandAllSheetsCommand_CanExecute)); }
		}

		bool ExpandAllSheetsCommand_CanExecute(object? obj)
		{
			return true;
		}

		void ExpandAllSheetsCommand_Execute(object? obj)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "SolveOptionSets", "ExpandAllSheetsCommand_Execute"));
			// Only sheets change state; sort group and subsort nodes keep theirs.
			foreach (SheetSortGroup ssg in this.SheetGroupsFiltered)
			{
				foreach (SheetSubsortGroup sssg in ssg.SheetSubsorts)
				{
					foreach (ViewSheetModel vsm in sssg.Sheets)
						vsm.IsExpanded = true;
				}
			}
		}

		#endregion

		#region CollapseAllSheets Command

		public ICommand CollapseAllSheetsCommand
		{
			get { return new RelayCommand(new Action<object>(this.CollapseAllSheetsCommand_Execute), new Predicate<object>(this.CollapseAllSheetsCommand_CanExecute)); }
		}

		bool CollapseAllSheetsCommand_CanExecute(object? obj)
		{
			return true;
		}

		void CollapseAllSheetsCommand_Execute(object? obj)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "SolveOptionSets", "CollapseAllSheetsCommand_Execute"));
			foreach (SheetSortGroup ssg in this.SheetGroupsFiltered)
			{
				foreach (SheetSubsortGroup sssg in ssg.SheetSubsorts)
				{
					foreach (ViewSheetModel vsm in sssg.Sheets)
						vsm.IsExpanded = false;
				}
			}
		}

		#endregion

		#region SolveOnServer Command

		public ICommand SolveOnServerCommand
		{
			get { return new RelayCommand(new Action<object>(this.SolveOnServerCommand_Execute), new Predicate<object>(this.SolveOnServerCommand_CanExecute)); }
		}

		/// <summary>
		/// Decides whether the server option is available and keeps related state consistent each
		/// time it is evaluated. A missing dispatch queue folder or any exception forces
		/// SolveOnServer off and disables the command. When the folder exists, cloud model export
		/// is available while solving on the server, and otherwise only when authorised.
		/// </summary>
		bool SolveOnServerCommand_CanExecute(object? obj)
		{
			try
			{
				if (!Directory.Exists(this.DispatchQueue))
				{
					this.SolveOnServer = false;
					return false;
				}

				DirectoryInfo diDispatchQueue = new DirectoryInfo(this.DispatchQueue);
				if (diDispatchQueue.Exists)
				{
					if (this.SolveOnServer)
						this.IsCloudModelExportAvailable = true;

					if (!this.SolveOnServer)
					{
						this.IsCloudModelExportAvailable = false;

						if (this.IsAuthorized)
							this.IsCloudModelExportAvailable = true;
					}

					return true;
				}
			}
			catch (Exception Ex)
			{
				Logger.LogWarning(Ex);
			}

			this.SolveOnServer = false;
			return false;
		}

		void SolveOnServerCommand_Execute(object? obj)
		{
			// Only logs; the command does nothing else.
			Logger.LogDebug(string.Format("{0}.{1}", "SolveOptionSets", "SolveOnServerCommand_Execute"));
		}

		#endregion

		#region CheckHigh Command

		public ICommand CheckHighCommand
		{
			get { return new RelayCommand(new Action<object>(this.CheckHighCommand_Execute), new Predicate<object>(this.CheckHighCommand_CanExecute)); }
		}

		/// <summary>
		/// Available only when the dispatch queue folder exists and solving on the server is on.
		/// Whenever it is unavailable, the high flag is cleared and JobPriority is reset to Normal,
		/// so a priority can't outlast turning off remote solving.
		/// </summary>
		bool CheckHighCommand_CanExecute(object? obj)
		{
			try
			{
				if (!Directory.Exists(this.DispatchQueue))
					return false;
					
				DirectoryInfo diDispatchQueue = new DirectoryInfo(this.DispatchQueue);
				if (this.SolveOnServer)
					return true;
			}
			catch (Exception Ex)
			{
				Logger.LogWarning(Ex);
			}

			this.PriorityHigh = false;
			this.JobPriority = JobPriority.Normal;
			return false;
		}

		void CheckHighCommand_Execute(object? obj)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "SolveOptionSets", "CheckHighCommand_Execute"));
			// The command parameter must be this window itself; any other type fails the cast.
			// High and low are mutually exclusive: checking high clears low, and unchecking high
			// returns JobPriority to Normal.
			SolveOptionSets optionSets = (SolveOptionSets)obj;
			if (optionSets.PriorityHigh)
			{
				optionSets.JobPriority = JobPriority.High;
				optionSets.PriorityLow = false;
			}
			else if (!optionSets.PriorityHigh)
				optionSets.JobPriority = JobPriority.Normal;
		}

		#endregion

		#region CheckLow Command

		public ICommand CheckLowCommand
		{
			get { return new RelayCommand(new Action<object>(this.CheckLowCommand_Execute), new Predicate<object>(this.CheckLowCommand_CanExecute)); }
		}

		/// <summary>
		/// Mirror of CheckHigh for the low flag. Because both commands reset JobPriority to Normal
		/// when unavailable, either one can clear a priority set through the other.
		/// </summary>
		bool CheckLowCommand_CanExecute(object? obj)
		{
			try
			{
				if (!Directory.Exists(this.DispatchQueue))
					return false;
					
				DirectoryInfo diDispatchQueue = new DirectoryInfo(this.DispatchQueue);
				if (this.SolveOnServer)
					return true;
			}
			catch (Exception Ex)
			{
				Logger.LogWarning(Ex);
			}

			this.PriorityLow = false;
			this.JobPriority = JobPriority.Normal;
			return false;
		}

		void CheckLowCommand_Execute(object? obj)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "SolveOptionSets", "CheckLowCommand_Execute"));
			// Same parameter rule as CheckHigh. Checking low sets Low priority and clears high,
			// and unchecking it returns to Normal.
			SolveOptionSets optionSets = (SolveOptionSets)obj;
			if (optionSets.PriorityLow)
			{
				optionSets.JobPriority = JobPriority.Low;
				optionSets.PriorityHigh = false;
			}
			else if (!optionSets.PriorityLow)
				optionSets.JobPriority = JobPriority.Normal;
		}

		#endregion
	}
}
