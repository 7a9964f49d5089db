/*
 * Backs a WPF dialog for adding one lot job sheet set entry: the user picks a views/sheet set and
 * a PDF export setting and enters a rule, either typed or built in the rule builder dialog. The
 * window is its own DataContext, so its XAML binds to the dependency properties declared here. The
 * OK command's CanExecute check compares EditOpt with OriginalOpt to set IsDirty, validates the
 * rule and the selections, and writes ErrorMessage. OK then normalizes the rule and closes with a
 * true DialogResult, leaving the result in EditOpt.
 */
using System;
using System.CodeDom.Compiler;
using System.Collections.ObjectModel;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Input;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.Views;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit.Views
{
	[DesignerGenerated]
	public partial class AddLotJobSheetSet : Window
	{
		public string lspecFile;

		/// <summary>
		/// Recomputed each time the OK command's CanExecute is queried.
		/// </summary>
		public bool IsDirty;

		public bool IsValid;

		public LotJobSheetSet OriginalOpt;

		/// <summary>
		/// Entries already present; their sheet set names are compared without regard to case, so
		/// the same set cannot be added twice.
		/// </summary>
		public ObservableCollection<LotJobSheetSet> oldvssList;

		/// <summary>
		/// These are registered as dependency properties so that bindings in the window's XAML are
		/// notified when the values are set.
		/// </summary>
		public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(AddLotJobSheetSet));

		public static readonly DependencyProperty EditOptProperty = DependencyProperty.Register("EditOpt", typeof(LotJobSheetSet), typeof(AddLotJobSheetSet));

		public static readonly DependencyProperty ExportPDFSettingsListProperty = DependencyProperty.Register("ExportPDFSettingsList", typeof(ObservableCollection<ExportPDFSettingsModel>), typeof(AddLotJobSheetSet));

		public static readonly DependencyProperty ViewSheetSetListProperty = DependencyProperty.Register("ViewSheetSetList", typeof(ObservableCollection<ViewSheetSetModel>), typeof(AddLotJobSheetSet));

		public static readonly DependencyProperty OriginalLotJobSheetSetProperty = DependencyProperty.Register("OriginalLotJobSheetSet", typeof(LotJobSheetSet), typeof(AddLotJobSheetSet));

		public static readonly DependencyProperty tmpLotJobSheetSetProperty = DependencyProperty.Register("tmpLotJobSheetSet", typeof(LotJobSheetSet), typeof(AddLotJobSheetSet));

		public string ErrorMessage
		{
			get
			{
				return Conversions.ToString(this.GetValue(AddLotJobSheetSet.ErrorMessageProperty));
			}
			set
			{
				this.SetValue(AddLotJobSheetSet.ErrorMessageProperty, value);
			}
		}

		public LotJobSheetSet EditOpt
		{
			get
			{
				return (LotJobSheetSet)this.GetValue(AddLotJobSheetSet.EditOptProperty);
			}
			set
			{
				this.SetValue(AddLotJobSheetSet.EditOptProperty, value);
			}
		}

		public ObservableCollection<ExportPDFSettingsModel> ExportPDFSettingsList
		{
			get
			{
				return (ObservableCollection<ExportPDFSettingsModel>)this.GetValue(AddLotJobSheetSet.ExportPDFSettingsListProperty);
			}
			set
			{
				this.SetValue(AddLotJobSheetSet.ExportPDFSettingsListProperty, value);
			}
		}

		public ObservableCollection<ViewSheetSetModel> ViewSheetSetList
		{
			get
			{
				return (ObservableCollection<ViewSheetSetModel>)this.GetValue(AddLotJobSheetSet.ViewSheetSetListProperty);
			}
			set
			{
				this.SetValue(AddLotJobSheetSet.ViewSheetSetListProperty, value);
			}
		}

		public LotJobSheetSet OriginalLotJobSheetSet
		{
			get
			{
				return (LotJobSheetSet)this.GetValue(AddLotJobSheetSet.OriginalLotJobSheetSetProperty);
			}
			set
			{
				this.SetValue(AddLotJobSheetSet.OriginalLotJobSheetSetProperty, value);
			}
		}

		public LotJobSheetSet tmpLotJobSheetSet
		{
			get
			{
				return (LotJobSheetSet)this.GetValue(AddLotJobSheetSet.tmpLotJobSheetSetProperty);
			}
			set
			{
				this.SetValue(AddLotJobSheetSet.tmpLotJobSheetSetProperty, value);
			}
		}

		private void RuleBuilder_Click(object sender, RoutedEventArgs e)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "AddLotJobSheetSet", "RuleBuilder_Click"), null);
			RuleBuilder ruleBuilder = new RuleBuilder(this.lspecFile);
			// The builder starts from the current rule text and from option groups read from the
			// lspec file. The rule is replaced only when the dialog returns true, and focus
			// returns to the rule box either way.
			ruleBuilder.Rule = new OptRule(this.lspecFile, this.EditOpt.Rule);
			ruleBuilder.OptGroups = global::GarbeRen.Common.GarbeRenXml.GetOptGroups(this.lspecFile, null, null, true);
			bool? flag = ruleBuilder.ShowDialog();
			if (flag.GetValueOrDefault())
			{
				this.EditOpt.Rule = ruleBuilder.Rule.GetRuleString();
			}
			this.tbRule.Focus();
		}

		public ICommand OkCommand
		{
			get
			{
				// A new RelayCommand is built on each read; its CanExecute is where validation and
				// ErrorMessage updates happen.
				return new RelayCommand(new Action<object>(this.OkCommand_Execute), new Predicate<object>(this.OkCommand_CanExecute));
			}
		}

		private bool OkCommand_CanExecute(object obj)
		{
			// Dirty means the PDF setting name (case ignored), the trimmed rule (case ignored) or
			// IsChecked differs. OriginalOpt is a newly constructed LotJobSheetSet from the
			// constructor, so the comparison is against that fresh instance.
			if (Operators.CompareString(this.EditOpt.ExportPDFSettingsModel.Name.ToLower(), this.OriginalOpt.ExportPDFSettingsModel.Name.ToLower(), false) == 0 && Operators.CompareString(this.EditOpt.Rule.Trim().ToLower(), this.OriginalOpt.Rule.Trim().ToLower(), false) == 0 && this.EditOpt.IsChecked == this.OriginalOpt.IsChecked)
			{
				this.IsDirty = false;
			}
			else
			{
				this.IsDirty = true;
			}
			// Checks run in a fixed order, and the first failure sets ErrorMessage and disables
			// OK: a rule parse error, then a sheet set name already in use, then no sheet set
			// chosen, then an empty PDF setting name.
			OptRule optRule = new OptRule(this.lspecFile, this.EditOpt.Rule.Trim());
			RulePart rulePart = optRule.ValidRule(this.lspecFile);
			if (rulePart != null)
			{
				this.IsValid = false;
				this.ErrorMessage = "Rule error near ' " + rulePart.DisplayText + " '";
				return false;
			}
			foreach (LotJobSheetSet oldss in this.oldvssList)
			{
				// The null check inside the loop lets an unselected set fall through to the "must
				// be selected" message below. Names are compared after ToLower, so "Set A" and
				// "set a" clash.
				if (this.EditOpt.ViewSheetSetModel.ViewSheetSet != null && Operators.CompareString(this.EditOpt.ViewSheetSetModel.ViewSheetSet.Name.ToLower(), oldss.ViewSheetSet.Name.ToLower(), false) == 0)
				{
					this.IsValid = false;
					this.ErrorMessage = "Views/Sheet Set is already in use";
					return false;
				}
			}
			if (this.EditOpt.ViewSheetSetModel.ViewSheetSet == null)
			{
				this.IsValid = false;
				this.ErrorMessage = "Views/Sheet Set must be selected to add";
				return false;
			}
			if (this.EditOpt.ExportPDFSettingsModel.Name == "")
			{
				this.IsValid = false;
				this.ErrorMessage = "PDF Export must be selected to add";
				return false;
			}
			this.IsValid = true;
			this.ErrorMessage = "";
			// Valid but unchanged input still leaves OK disabled, because the result returned is
			// IsDirty.
			return this.IsDirty;
		}

		private void OkCommand_Execute(object obj)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "AddLotJobSheetSet", "OkCommand_Execute"), null);
			OptRule optRule = new OptRule(this.lspecFile, this.EditOpt.Rule);
			// The rule is parsed again and rewritten in the form GetRuleString produces before the
			// dialog closes with true.
			this.EditOpt.Rule = optRule.GetRuleString();
			this.DialogResult = new bool?(true);
			this.Close();
		}

		public ICommand CancelCommand
		{
			get
			{
				return new RelayCommand(new Action<object>(this.CancelCommand_Execute), new Predicate<object>(this.CancelCommand_CanExecute));
			}
		}

		private bool CancelCommand_CanExecute(object obj)
		{
			// Cancel is always enabled and closes with a false DialogResult, whatever EditOpt
			// holds.
			return true;
		}

		private void CancelCommand_Execute(object obj)
		{
			Logger.LogDebug(string.Format("{0}.{1}", "AddLotJobSheetSet", "CancelCommand_Execute"), null);
			this.DialogResult = new bool?(false);
			this.Close();
		}

		public AddLotJobSheetSet(Document doc, ObservableCollection<LotJobSheetSet> vssList)
		{
			// The flags are set before InitializeComponent; EditOpt and the choice lists are
			// assigned after it, and DataContext is set last, so bindings resolve against the
			// filled values.
			this.IsDirty = false;
			this.IsValid = false;
			this.InitializeComponent();
			this.EditOpt = new LotJobSheetSet();
			this.OriginalOpt = new LotJobSheetSet();
			this.ViewSheetSetList = new ObservableCollection<ViewSheetSetModel>(ProjectTools.GetViewSheetSetList(doc));
			this.ExportPDFSettingsList = new ObservableCollection<ExportPDFSettingsModel>(ProjectTools.GetExportPDFSettingsList(doc, true));
			this.oldvssList = vssList;
			this.DataContext = this;
		}
	}
}
