/*
 * A WPF dialog for editing a LotJobSheetSet that binds to itself: the constructor fills the PDF
 * export settings and sheet set lists from the Revit document and sets DataContext to the window.
 * The caller supplies lspecFile and the baseline OriginalOpt, and EditOpt holds the values being
 * edited. Each time the OK command's availability is checked, EditOpt is compared with OriginalOpt
 * to set IsDirty, and the rule is validated against lspecFile to set IsValid and ErrorMessage. OK
 * is enabled only for a valid, changed set. On OK the rule is rewritten through OptRule before the
 * dialog returns true.
 */
using System;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Autodesk.Revit.DB;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Common.Views;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Views
{
    public partial class EditLotJobSheetSet : System.Windows.Window
    {

        #region "Properties"
        /// <summary>
        /// Path read by OptRule, RuleBuilder and GarbeRenXml.GetOptGroups; nothing in this class
        /// assigns it.
        /// </summary>
        public string lspecFile;
        /// <summary>
        /// Both flags are recomputed on every OkCommand_CanExecute call, so they reflect the last
        /// check rather than the current text.
        /// </summary>
        public bool IsDirty;
        public bool IsValid;
        /// <summary>
        /// Baseline for change detection; a plain field, so assigning it raises no binding
        /// notification.
        /// </summary>
        public LotJobSheetSet OriginalOpt;
        /// <summary>
        /// Registered without metadata, so each property defaults to its type's default value: null
        /// for the reference types here.
        /// </summary>
        public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(EditLotJobSheetSet));
        public static readonly DependencyProperty EditOptProperty = DependencyProperty.Register("EditOpt", typeof(LotJobSheetSet), typeof(EditLotJobSheetSet));
        public static readonly DependencyProperty ExportPDFSettingsListProperty = DependencyProperty.Register("ExportPDFSettingsList", typeof(ObservableCollection<ExportPDFSettingsModel>), typeof(EditLotJobSheetSet));
        public static readonly DependencyProperty ViewSheetSetListProperty = DependencyProperty.Register("ViewSheetSetList", typeof(ObservableCollection<LotJobSheetSet>), typeof(EditLotJobSheetSet));
        public static readonly DependencyProperty OriginalLotJobSheetSetProperty = DependencyProperty.Register("OriginalLotJobSheetSet", typeof(LotJobSheetSet), typeof(EditLotJobSheetSet));
        public static readonly DependencyProperty tmpLotJobSheetSetProperty = DependencyProperty.Register("tmpLotJobSheetSet", typeof(LotJobSheetSet), typeof(EditLotJobSheetSet));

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

        public LotJobSheetSet EditOpt
        {
            get
            {
                return (LotJobSheetSet)GetValue(EditOptProperty);
            }

            set
            {
                SetValue(EditOptProperty, value);
            }
        }

        public ObservableCollection<GarbeRen.Revit.Models.ExportPDFSettingsModel> ExportPDFSettingsList
        {
            get
            {
                return (ObservableCollection<GarbeRen.Revit.Models.ExportPDFSettingsModel>)GetValue(ExportPDFSettingsListProperty);
            }

            set
            {
                SetValue(ExportPDFSettingsListProperty, value);
            }
        }

        public ObservableCollection<GarbeRen.Revit.Models.LotJobSheetSet> ViewSheetSetList
        {
            get
            {
                return (ObservableCollection<GarbeRen.Revit.Models.LotJobSheetSet>)GetValue(ViewSheetSetListProperty);
            }

            set
            {
                SetValue(ViewSheetSetListProperty, value);
            }
        }

        public LotJobSheetSet OriginalLotJobSheetSet
        {
            get
            {
                return (LotJobSheetSet)GetValue(OriginalLotJobSheetSetProperty);
            }

            set
            {
                SetValue(OriginalLotJobSheetSetProperty, value);
            }
        }

        public LotJobSheetSet tmpLotJobSheetSet
        {
            get
            {
                return (LotJobSheetSet)GetValue(tmpLotJobSheetSetProperty);
            }

            set
            {
                SetValue(tmpLotJobSheetSetProperty, value);
            }
        }
        #endregion

        #region "UI Event Handlers"
        /// <summary>
        /// The builder starts from the current rule parsed by OptRule, and only an accepted builder
        /// writes its rebuilt string back, so cancelling leaves EditOpt.Rule unchanged.
        /// </summary>
        private void RuleBuilder_Click(object sender, RoutedEventArgs e)
        {
            Logger.LogDebug("EditLotJobSheetSet.RuleBuilder_Click");

            RuleBuilder ruleBuilderForm = new RuleBuilder(lspecFile);
            ruleBuilderForm.Rule = new OptRule(lspecFile, EditOpt.Rule);
            ruleBuilderForm.OptGroups = GarbeRenXml.GetOptGroups(lspecFile, null, null, true);

            if (ruleBuilderForm.ShowDialog() == true)
            {
                EditOpt.Rule = ruleBuilderForm.Rule.GetRuleString();
            }

            // Focus returns to the rule text box whether or not the builder was accepted.
            tbRule.Focus();
        }
        #endregion

        #region "Commands"
        /// <summary>
        /// A new RelayCommand is built on every read; its predicate is where the dirty, valid and
        /// error state gets refreshed.
        /// </summary>
        public System.Windows.Input.ICommand OkCommand
        {
            get
            {
                return new RelayCommand(new Action<object>(this.OkCommand_Execute), new Predicate<object>(this.OkCommand_CanExecute));
            }
        }

        private bool OkCommand_CanExecute(object obj)
        {
            // Names and rules are lowered before a binary compare, and rules are also trimmed, so
            // case or edge spaces alone don't count as a change: "A AND B " against "a and b"
            // leaves IsDirty false.
            if (Operators.CompareString(EditOpt.ExportPDFSettingsModel.Name.ToLower(), OriginalOpt.ExportPDFSettingsModel.Name.ToLower(), false) != 0
                || Operators.CompareString(EditOpt.Rule.Trim().ToLower(), OriginalOpt.Rule.Trim().ToLower(), false) != 0
                || EditOpt.IsChecked != OriginalOpt.IsChecked)
            {
                IsDirty = true;
            }
            else
            {
                IsDirty = false;
            }

            // ValidRule returns the offending rule part, or null when the whole rule parses; that
            // part's DisplayText is shown in the error.
            var ruleObj = new OptRule(lspecFile, EditOpt.Rule.Trim());
            var rPart = ruleObj.ValidRule(lspecFile);
            if (rPart is object)
            {
                IsValid = false;
                ErrorMessage = "Rule error near ' " + rPart.DisplayText + " '";
                return false;
            }
            else
            {
                IsValid = true;
                ErrorMessage = "";
                // A valid rule still keeps OK disabled until something differs from OriginalOpt.
                if (IsDirty)
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
        }

        private void OkCommand_Execute(object obj)
        {
            Logger.LogDebug("EditLotJobSheetSet.OkCommand_Execute");
            // The typed rule is parsed and re-serialized, so EditOpt.Rule is stored in the form
            // GetRuleString produces.
            var ruleObj = new OptRule(lspecFile, EditOpt.Rule);
            EditOpt.Rule = ruleObj.GetRuleString();
            DialogResult = true;
            Close();
        }

        public System.Windows.Input.ICommand CancelCommand
        {
            get
            {
                return new RelayCommand(new Action<object>(this.CancelCommand_Execute), new Predicate<object>(this.CancelCommand_CanExecute));
            }
        }

        private bool CancelCommand_CanExecute(object obj)
        {
            return true;
        }

        private void CancelCommand_Execute(object obj)
        {
            Logger.LogDebug("EditLotJobSheetSet.CancelCommand_Execute");
            // EditOpt is not reset, so edits already bound into it remain; only the false result
            // marks them as discarded.
            DialogResult = false;
            Close();
        }
        #endregion

        #region "Constructor"
        /// <summary>
        /// The flags are set before InitializeComponent, and DataContext is assigned last so
        /// bindings resolve against populated properties.
        /// </summary>
        public EditLotJobSheetSet(Autodesk.Revit.DB.Document doc)
        {
            IsDirty = false;
            IsValid = false;
            InitializeComponent();
            EditOpt = new LotJobSheetSet();
            OriginalOpt = new LotJobSheetSet();
            ExportPDFSettingsList = new ObservableCollection<ExportPDFSettingsModel>(ProjectTools.GetExportPDFSettingsList(doc, true));
            ViewSheetSetList = new ObservableCollection<LotJobSheetSet>(SettingTools.GetLotJobSheetSets(doc));
            DataContext = this;
        }
        #endregion
    }
}
