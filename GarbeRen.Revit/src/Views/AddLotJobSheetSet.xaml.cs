/*
 * A dialog for adding a sheet-set entry: the user picks a Views/Sheet Set and a PDF export setting
 * and can write a rule. The constructor loads both pick lists from the Revit document and binds
 * the window to itself. Each time WPF queries OkCommand's CanExecute, it re-runs validation, sets
 * IsDirty, IsValid and ErrorMessage, and enables OK only for a valid entry that differs from a
 * blank original. Execute normalizes the rule text and closes with DialogResult true.
 */
using Autodesk.Revit.DB;
using GarbeRen.Common.Models;
using GarbeRen.Common.Views;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Input;

namespace GarbeRen.Revit.Views
{
    /// <summary>
    /// Interaction logic for AddLotJobSheetSet.xaml
    /// </summary>
    public partial class AddLotJobSheetSet : Window
    {
		/// <summary>
		/// Not set by the constructor; the rule builder and every validation pass parse against
		/// whatever value it holds when they run.
		/// </summary>
		public string lspecFile;


		#region DependencyProperties

		public static readonly DependencyProperty ErrorMessageProperty =
			DependencyProperty.Register("ErrorMessage", typeof(string), typeof(AddLotJobSheetSet));
		/// <summary>
		/// Bound for display; CanExecute writes the current validation message here, or clears it
		/// when the entry passes.
		/// </summary>
		public string ErrorMessage
		{
			get { return (string)GetValue(ErrorMessageProperty); }
			set { SetValue(ErrorMessageProperty, value); }
		}
		//--------------------------------------------------------------------------------------------------
		public static readonly DependencyProperty EditOptProperty =
			DependencyProperty.Register("EditOpt", typeof(LotJobSheetSet), typeof(AddLotJobSheetSet));

		/// <summary>
		/// The entry being built; the constructor starts it as a new LotJobSheetSet, and the
		/// bindings and checks below read it.
		/// </summary>
		public LotJobSheetSet EditOpt
		{
			get { return (LotJobSheetSet)GetValue(EditOptProperty); }
			set { SetValue(EditOptProperty, value); }
		}

		public static readonly DependencyProperty ExportPDFSettingsListProperty =
			DependencyProperty.Register("ExportPDFSettingsList", typeof(ObservableCollection<ExportPDFSettingsModel>), typeof(AddLotJobSheetSet));

		public  ObservableCollection<ExportPDFSettingsModel> ExportPDFSettingsList
		{
			get { return (ObservableCollection<ExportPDFSettingsModel>)GetValue(ExportPDFSettingsListProperty); }
			set { SetValue(ExportPDFSettingsListProperty, value); }
		}

		public static readonly DependencyProperty ViewSheetSetListProperty =
			DependencyProperty.Register("ViewSheetSetList", typeof(ObservableCollection<ViewSheetSetModel>), typeof(AddLotJobSheetSet));

		public ObservableCollection<ViewSheetSetModel> ViewSheetSetList
		{
			get { return (ObservableCollection<ViewSheetSetModel>)GetValue(ViewSheetSetListProperty); }
			set { SetValue(ViewSheetSetListProperty, value); }
		}


		//--------------------------------------------------------------------------------------------------
		public static readonly DependencyProperty OriginalLotJobSheetSetProperty =
			DependencyProperty.Register("OriginalLotJobSheetSet", typeof(LotJobSheetSet), typeof(AddLotJobSheetSet));

		public LotJobSheetSet OriginalLotJobSheetSet
		{
			get { return (LotJobSheetSet)GetValue(OriginalLotJobSheetSetProperty); }
			set { SetValue(OriginalLotJobSheetSetProperty, value); }
		}
		//--------------------------------------------------------------------------------------------------
		public static readonly DependencyProperty tmpLotJobSheetSetProperty =
			DependencyProperty.Register("tmpLotJobSheetSet", typeof(LotJobSheetSet), typeof(AddLotJobSheetSet));

		public LotJobSheetSet tmpLotJobSheetSet
		{
			get { return (LotJobSheetSet)GetValue(tmpLotJobSheetSetProperty); }
			set { SetValue(tmpLotJobSheetSetProperty, value); }
		}
		#endregion



		/// <summary>
		/// Opens the rule builder with the current rule parsed against lspecFile. The rule is
		/// replaced only when the builder returns true, and focus goes back to the rule box either
		/// way.
		/// </summary>
		private void RuleBuilder_Click(object sender, RoutedEventArgs e)
		{
            Logger.LogDebug($"{this.GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

			RuleBuilder wnd = new RuleBuilder(lspecFile);
			wnd.Rule = new OptRule(lspecFile, EditOpt.Rule);

			wnd.OptGroups = GarbeRen.Common.GarbeRenXml.GetOptGroups(lspecFile,null, null, true);

			if (wnd.ShowDialog() == true) EditOpt.Rule = wnd.Rule.GetRuleString();
			tbRule.Focus();
		}



		public ICommand OkCommand
		{
			// Each get creates a new RelayCommand around the same two handlers.
			get { return new RelayCommand(OkCommand_Execute, OkCommand_CanExecute); }
		}


		public bool IsDirty = false;
		public bool IsValid = false;
		/// <summary>
		/// A blank entry set in the constructor. Dirtiness is measured against it, so choosing any
		/// PDF setting, typing any non-empty rule or changing IsChecked counts as a change.
		/// </summary>
		public LotJobSheetSet OriginalOpt;
		/// <summary>
		/// The existing entries, kept by reference; a chosen set whose name matches one of theirs,
		/// ignoring case, is rejected.
		/// </summary>
		public ObservableCollection<LotJobSheetSet> oldvssList;


		/// <summary>
		/// Checks run in this order: dirtiness, rule parse, duplicate set name, set selected, PDF
		/// setting selected. Only the first failure is shown.
		/// </summary>
		private bool OkCommand_CanExecute(object obj)
		{
			if (EditOpt.ExportPDFSettingsModel.Name.ToLower() != OriginalOpt.ExportPDFSettingsModel.Name.ToLower()||EditOpt.Rule.Trim().ToLower() != OriginalOpt.Rule.Trim().ToLower()||
				EditOpt.IsChecked != OriginalOpt.IsChecked)
				IsDirty = true;
			else
			{
				IsDirty = false;
			}

			OptRule pOptRule = new OptRule(lspecFile, EditOpt.Rule.Trim());
			RulePart firstErrorPart = pOptRule.ValidRule(lspecFile);
			if (firstErrorPart != null)
			{
				IsValid = false;
				ErrorMessage = "Rule error near ' " + firstErrorPart.DisplayText + " '";
				return false;
			}

			// Names are compared ignoring case, so "Set A" and "set a" collide. The null check
			// skips the comparison when no set is chosen; that case is reported after the loop.
			foreach (LotJobSheetSet item in oldvssList)
			{
				if(EditOpt.ViewSheetSetModel.ViewSheetSet != null)
					if (EditOpt.ViewSheetSetModel.ViewSheetSet.Name.ToLower() == item.ViewSheetSet.Name.ToLower() )
					{
						IsValid = false;
						ErrorMessage = "Views/Sheet Set is already in use";
						return false;
					}
			}

			if (EditOpt.ViewSheetSetModel.ViewSheetSet == null) {
				IsValid = false;
				ErrorMessage = "Views/Sheet Set must be selected to add";
				return false;
			}

			// An empty Name means no PDF export setting has been chosen.
			if(EditOpt.ExportPDFSettingsModel.Name == "")
			{
				IsValid = false;
				ErrorMessage = "PDF Export must be selected to add";
				return false;
			}

			IsValid = true;
			ErrorMessage = "";

			// A valid but unchanged entry keeps OK disabled, even though ErrorMessage is cleared.
			if (IsDirty) return true;
			return false;

		}


		/// <summary>
		/// Runs the rule through OptRule, so the stored text is its GetRuleString form rather than
		/// the text as typed.
		/// </summary>
		private void OkCommand_Execute(object obj)
		{
            Logger.LogDebug($"{this.GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");


            OptRule pOptRule = new OptRule(lspecFile, EditOpt.Rule);

            EditOpt.Rule = pOptRule.GetRuleString();			

			DialogResult = true;
			Close();
		}


		public ICommand CancelCommand
		{
			get { return new RelayCommand(CancelCommand_Execute, CancelCommand_CanExecute); }
		}
		/// <summary>
		/// Cancel is always enabled and closes with DialogResult false, leaving EditOpt as edited.
		/// </summary>
		private bool CancelCommand_CanExecute(object obj)
		{
			return true;
		}
		private void CancelCommand_Execute(object obj)
		{
            Logger.LogDebug($"{this.GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");

            DialogResult = false;
			Close();
		}

		/// <summary>
		/// InitializeComponent runs before the properties are set, and DataContext is assigned
		/// last, so the bindings resolve against this window's properties once the lists are
		/// loaded.
		/// </summary>
		public AddLotJobSheetSet(Document doc, ObservableCollection<LotJobSheetSet> vssList)
		{
			IsDirty = false;
			IsValid = false;
			InitializeComponent();
			this.EditOpt = new LotJobSheetSet();
			this.OriginalOpt = new LotJobSheetSet();
			ViewSheetSetList = new ObservableCollection<ViewSheetSetModel>(ProjectTools.GetViewSheetSetList(doc));
			ExportPDFSettingsList = new ObservableCollection<ExportPDFSettingsModel>(ProjectTools.GetExportPDFSettingsList(doc,true));
			oldvssList = vssList;
			
			DataContext = this;
		}


		
	}
}
