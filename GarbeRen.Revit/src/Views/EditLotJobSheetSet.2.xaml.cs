/*
 * A WPF dialog for editing one lot job sheet set: which PDF export settings it uses, its rule
 * string and its checked flag. The constructor loads the PDF export settings and existing sheet
 * sets from the Revit document into bound lists and binds the window to itself. The OK command's
 * can-execute check compares EditOpt with OriginalOpt to set IsDirty, validates the rule through
 * OptRule to set IsValid and ErrorMessage, and enables OK only when the rule is valid and
 * something changed. OK stores the rule in its normalized form and closes with a true dialog
 * result, while Cancel closes with false.
 */
#pragma warning disable
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO.Abstractions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;
using System.Windows.Input;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using GarbeRen.Common;
using GarbeRen.Common.Views;
using GarbeRen.Common.Models;

namespace GarbeRen.Revit.Views
{
    [DesignerGenerated()]
    public partial class EditLotJobSheetSet : Window
    {
        /// <summary>
        /// Spec source passed to every OptRule, to RuleBuilder and to GarbeRenXml.GetOptGroups; it
        /// stays empty unless assigned from outside the class.
        /// </summary>
        public string lspecFile = "";
        public bool IsDirty = false;
        public bool IsValid = false;
        /// <summary>
        /// Baseline for the dirty check; the constructor replaces it with a new object, so it holds
        /// no earlier values unless assigned after construction.
        /// </summary>
        public Models.LotJobSheetSet OriginalOpt = new();

        public string ErrorMessage
        {
            get
            {
                return Conversions.ToString(GetValue(ErrorMessageProperty));
            }

            set
            {
                SetValue(ErrorMessageProperty, value);
            }
        }

        public Models.LotJobSheetSet EditOpt
        {
            get
            {
                return (Models.LotJobSheetSet)GetValue(EditOptProperty);
            }

            set
            {
                SetValue(EditOptProperty, value);
            }
        }

        public ObservableCollection<Models.ExportPDFSettingsModel> ExportPDFSettingsList
        {
            get
            {
                return (ObservableCollection<Models.ExportPDFSettingsModel>)GetValue(ExportPDFSettingsListProperty);
            }

            set
            {
                SetValue(ExportPDFSettingsListProperty, value);
            }
        }

        public ObservableCollection<Models.LotJobSheetSet> ViewSheetSetList
        {
            get
            {
                return (ObservableCollection<Models.LotJobSheetSet>)GetValue(ViewSheetSetListProperty);
            }

            set
            {
                SetValue(ViewSheetSetListProperty, value);
            }
        }

        public Models.LotJobSheetSet OriginalLotJobSheetSet
        {
            get
            {
                return (Models.LotJobSheetSet)GetValue(OriginalLotJobSheetSetProperty);
            }

            set
            {
                SetValue(OriginalLotJobSheetSetProperty, value);
            }
        }

        public Models.LotJobSheetSet tmpLotJobSheetSet
        {
            get
            {
                return (Models.LotJobSheetSet)GetValue(tmpLotJobSheetSetProperty);
            }

            set
            {
                SetValue(tmpLotJobSheetSetProperty, value);
            }
        }
        /// <summary>
        /// Registered with this window as owner so XAML bindings follow changes; with no metadata
        /// given, each property starts at its type's default.
        /// </summary>
        public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(EditLotJobSheetSet));
        public static readonly DependencyProperty EditOptProperty = DependencyProperty.Register("EditOpt", typeof(Models.LotJobSheetSet), typeof(EditLotJobSheetSet));


        public static readonly DependencyProperty ExportPDFSettingsListProperty = DependencyProperty.Register("ExportPDFSettingsList", typeof(ObservableCollection<Models.ExportPDFSettingsModel>), typeof(EditLotJobSheetSet));


        public static readonly DependencyProperty ViewSheetSetListProperty = DependencyProperty.Register("ViewSheetSetList", typeof(ObservableCollection<Models.LotJobSheetSet>), typeof(EditLotJobSheetSet));


        public static readonly DependencyProperty OriginalLotJobSheetSetProperty = DependencyProperty.Register("OriginalLotJobSheetSet", typeof(Models.LotJobSheetSet), typeof(EditLotJobSheetSet));


        public static readonly DependencyProperty tmpLotJobSheetSetProperty = DependencyProperty.Register("tmpLotJobSheetSet", typeof(Models.LotJobSheetSet), typeof(EditLotJobSheetSet));

        /// <summary>
        /// Seeds the builder with the current rule and the spec file's option groups; a closed or
        /// cancelled builder returns false or null, which GetValueOrDefault treats as false, so the
        /// rule is left unchanged.
        /// </summary>
        private void RuleBuilder_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            var rb = new RuleBuilder(lspecFile);
            rb.Rule = new OptRule(lspecFile, EditOpt.Rule);
            rb.OptGroups = GarbeRenXml.GetOptGroups(lspecFile);
            var ship = rb.ShowDialog();
            if (ship.GetValueOrDefault() == true)
            {
                EditOpt.Rule = rb.Rule.GetRuleString();
            }
            tbRule.Focus();
        }

        private ICommand okCommand;
        /// <summary>
        /// Created once on first access; OkCommand_CanExecute is the only place in this class that
        /// recomputes IsDirty, IsValid and ErrorMessage, so those values are only as fresh as the
        /// last can-execute evaluation.
        /// </summary>
        public ICommand OkCommand => okCommand ?? (okCommand = new Helpers.RelayCommand(OkCommand_Execute, OkCommand_CanExecute));

        private bool OkCommand_CanExecute(object obj)
        {
            // PURPOSE: [4.2.0] Validtae the form
            if (string.Compare(EditOpt.ExportPDFSettingsModel.Name.ToLower(), OriginalOpt.ExportPDFSettingsModel.Name.ToLower()) == 0 && string.Compare(EditOpt.Rule.Trim().ToLower(), OriginalOpt.Rule.Trim().ToLower()) == 0 && EditOpt.IsChecked == OriginalOpt.IsChecked)
            {
                // Not dirty only when all three match: the settings name ignoring case, the rule
                // ignoring case and outer whitespace, and IsChecked; for example "Opt1 AND Opt2 "
                // equals "opt1 and opt2".
                IsDirty = false;
            }
            else
            {
                IsDirty = true;
            }
            // Validation runs even when nothing changed, so an unchanged but invalid rule still
            // shows an error; a non-null result marks the part of the rule where parsing failed.
            var r = new OptRule(lspecFile, EditOpt.Rule.Trim());
            var p0 = r.ValidRule(lspecFile);
            if (p0 is not null)
            {
                IsValid = false;
                ErrorMessage = "Rule error near ' " + p0.DisplayText + " '";
                return false;
            }

            // OK is enabled only when the rule is valid and at least one of the three compared
            // fields differs.
            IsValid = true;
            ErrorMessage = "";

            // ReSharper disable once ConvertIfToOrExpression
            if (IsDirty)
                return true;
            else
            {
                return false;
            }
        }

        private void OkCommand_Execute(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            // Rebuilding the rule through OptRule stores the form produced by GetRuleString, so
            // the caller reads a normalized rule after the true DialogResult.
            var r = new OptRule(lspecFile, EditOpt.Rule);
            EditOpt.Rule = r.GetRuleString();
            DialogResult = true;
            Close();
        }

        private ICommand cancelCommand;
        public ICommand CancelCommand => cancelCommand ?? (cancelCommand = new Helpers.RelayCommand(CancelCommand_Execute, CancelCommand_CanExecute));

        private bool CancelCommand_CanExecute(object obj)
        {
            return true;
        }

        private void CancelCommand_Execute(object obj)
        {
            Logger.LogDebug($"{GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}");
            DialogResult = false;
            Close();
        }

        /// <summary>
        /// InitializeComponent runs before the properties are filled, and DataContext is set last
        /// so bindings resolve against the loaded lists.
        /// </summary>
        public EditLotJobSheetSet(Autodesk.Revit.DB.Document doc)
        {
            IsDirty = false;
            IsValid = false;
            InitializeComponent();
            EditOpt = new Models.LotJobSheetSet();
            OriginalOpt = new Models.LotJobSheetSet();
            ExportPDFSettingsList = new ObservableCollection<Models.ExportPDFSettingsModel>(Revit.ProjectTools.GetExportPDFSettingsList(doc, true));
            ViewSheetSetList = new ObservableCollection<Models.LotJobSheetSet>(Revit.SettingTools.GetLotJobSheetSets(doc));
            DataContext = this;
        }
    }
}
