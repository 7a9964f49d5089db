/*
 * Backs the dialog that adds or edits one view sort and subsort pair of the detail settings. A
 * constructor takes the editable row, either filled from the selected row or new and empty. It
 * then loads the available sort and subsort names from the document of the chosen reference link.
 * OK is enabled only while validation passes; validation updates ErrorMessage as it runs and
 * rejects empty values and a pair that would duplicate another row in the detail settings. OK
 * closes the window with a true dialog result, and Cancel closes it without setting one.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Properties;
using GarbeRen.Revit.Views;
using static GarbeRen.Revit.ProjectTools;

namespace GarbeRen.Revit.ViewModels
{
    public class SortSubsortRowViewModel : DependencyObject
    {
        #region Dependency Properties

        public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(SortSubsortRowViewModel));
        public static readonly DependencyProperty SortSubDataProperty = DependencyProperty.Register("SortSubData", typeof(Models.SortSubSortRowDataModel), typeof(SortSubsortRowViewModel));

        /// <summary>
        /// Window that the OK and Cancel commands close.
        /// </summary>
        private EditSortSubSortRow ui;
        private DetailSettingsViewModel detailSettingsVM;
        /// <summary>
        /// Sort and subsort as they were on entry; if both are null or empty the duplicate check
        /// runs in add mode, otherwise in edit mode.
        /// </summary>
        private string initialSort;
        private string initialSubsort;
        /// <summary>
        /// Backing field for CloseOnStart, which is set when the reference project cannot be
        /// loaded.
        /// </summary>
        private bool CloseOnStartProperty;

        #endregion

        #region Properties
        public bool CloseOnStart
        {
            get { return CloseOnStartProperty; }
            set { 
                CloseOnStartProperty = value;
            }
        }
        
        public string ErrorMessage
        {
            get { return (string)GetValue(ErrorMessageProperty); }
            set { SetValue(ErrorMessageProperty, value); }
        }

        public Models.SortSubSortRowDataModel SortSubData
        {
            get { return (Models.SortSubSortRowDataModel)GetValue(SortSubDataProperty); }
            set { SetValue(SortSubDataProperty, value); }
        }

        #endregion

        #region OK Command

        /// <summary>
        /// A new RelayCommand is built on every read, and its enablement comes from
        /// OKCommand_CanExecute.
        /// </summary>
        public ICommand OKCommand
        {
            get { return new RelayCommand(OKCommand_Execute, OKCommand_CanExecute); }
        }

        /// <summary>
        /// Runs the full validation, so each time the command is queried it also refreshes
        /// ErrorMessage.
        /// </summary>
        private bool OKCommand_CanExecute(object obj)
        {
            if (!IsSettingsGood()) return false;
            return true;
        }

        private void OKCommand_Execute(object obj)
        {
            Common.Logger.LogDebug(String.Format("{0}.{1}", "SortSubsortRowViewModel", "OKCommand_Execute"));

            // DialogResult is set before Close so the opener can tell OK from Cancel, which closes
            // without setting it.
            this.ui.DialogResult = true;
            this.ui.Close();
        }

        #endregion

        #region Cancel Command

        public ICommand CancelCommand
        {
            get { return new RelayCommand(CancelCommand_Execute, CancelCommand_CanExecute); }
        }

        private bool CancelCommand_CanExecute(object obj)
        {
            return true;
        }

        private void CancelCommand_Execute(object obj)
        {
            Common.Logger.LogDebug(String.Format("{0}.{1}", "SortSubsortRowViewModel", "CancelCommand_Execute"));

            this.ui.Close();
        }

        #endregion

        /// <summary>
        /// Refreshes the UI connected to the SortSubData property.
        /// </summary>
        public void RefreshSortSubDataProperty(Autodesk.Revit.DB.Document activeDoc, Models.RevitLinkModel revitLink)
        {
            Common.Logger.LogDebug(String.Format("{0}.{1}", "SortSubsortRowViewModel", "RefreshSortSubDataProperty"));
            // The document lookup runs outside the try, so any exception it throws goes to the
            // caller, which here is a constructor.
            Autodesk.Revit.DB.Document refDoc = ProjectTools.GetDocumentFromRevitLink(activeDoc, revitLink);
            try
            {
                // Both lists are replaced with new collections, not edited in place.
                this.SortSubData.Sorts = new ObservableCollection<string>(ProjectTools.GetSortsBySortType(refDoc, SortType.ViewSort));
                this.SortSubData.Subsorts = new ObservableCollection<string>(ProjectTools.GetSortsBySortType(refDoc, SortType.ViewSubsort));
            }
            catch (Exception ex)
            {
                string message = ex.Message;
                // When no document was resolved, the exception text is replaced with a fixed
                // message and CloseOnStart is set; any other failure shows only its own message.
                if (refDoc == null)
                {
                    message = "Cannot load detail reference project.";
                    this.CloseOnStart = true;
                }
                System.Windows.MessageBox.Show(message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                Common.Logger.LogError("RefreshSortSubDataProperty", ex);
            }
        }

        #region Validation Handlers

        /// <summary>
        /// The checks run in order, and the first failure sets ErrorMessage and returns false;
        /// passing all three clears the message.
        /// </summary>
        private bool IsSettingsGood()
        {
            Common.Logger.LogDebug(String.Format("{0}.{1}", "SortSubsortRowViewModel", "IsSettingsGood"));
            if (string.IsNullOrEmpty(this.SortSubData.Sort))
            {
                this.ErrorMessage = "Invalid view sort.";
                return false;
            }
            if (string.IsNullOrEmpty(this.SortSubData.SubSort))
            {
                this.ErrorMessage = "Invalid view subsort.";
                return false;
            }
            if (DoesSortSubsortRowExists())
            {
                this.ErrorMessage = "Duplicate view sort and subsort.";
                return false;
            }
            this.ErrorMessage = "";
            return true;
        }

        private bool DoesSortSubsortRowExists()
        {
            Common.Logger.LogDebug(String.Format("{0}.{1}", "SortSubsortRowViewModel", "DoesSortSubsortRowExists"));
            bool flag = false;
            // A row matches when its Sort and SubSort are equal by ordinal, case-sensitive
            // comparison, with null treated as empty on both sides.
            IEnumerable<Models.SortSubSortRowDataModel> rows = detailSettingsVM.SortSubSortRows.Where(row => string.CompareOrdinal(row.Sort ?? "", this.SortSubData.Sort ?? "") == 0 && string.CompareOrdinal(row.SubSort ?? "", this.SortSubData.SubSort ?? "") == 0);

            // True when both initial values are null or empty, which the code treats as adding a
            // new row.
            bool NotAdd = (string.IsNullOrEmpty(initialSort) && string.IsNullOrEmpty(initialSubsort));
            // Example: editing A/B without changing it, while the list holds A/B once, gives one
            // match and no duplicate; changing it to C/D when any row is C/D gives a duplicate.
            if (!NotAdd)
            {
                // Edit Mode
                bool changedValues = (string.CompareOrdinal(initialSort ?? "", this.SortSubData.Sort ?? "") != 0) || (string.CompareOrdinal(initialSubsort ?? "", this.SortSubData.SubSort ?? "") != 0);
                // values unchanged, and another one exists? duplicate
                if (!changedValues && rows.Count() > 1) flag = true;
                // values HAS changed, and some exist? duplicate
                if (changedValues && rows.Any()) flag = true;
            }
            else
            {
                // Add Mode
                if (rows.Any()) flag = true;
            }
            return flag;
        }

        #endregion

        /// <summary>
        /// Edit constructor: fills a new model from the selected row with CopyTo and edits that
        /// model. It records the starting Sort and SubSort, then loads the choices from the
        /// selected reference project of viewModel.
        /// </summary>
        public SortSubsortRowViewModel(Autodesk.Revit.DB.Document activeDoc, EditSortSubSortRow ui, DetailSettingsViewModel viewModel)
        {
            this.detailSettingsVM = viewModel;
            this.ui = ui;
            this.SortSubData = new Models.SortSubSortRowDataModel();
            viewModel.SelSortSubSortRow.CopyTo(this.SortSubData);
            this.initialSort = this.SortSubData.Sort;
            this.initialSubsort = this.SortSubData.SubSort;
            RefreshSortSubDataProperty(activeDoc, viewModel.SelReferenceProject);
            ErrorMessage = "";
        }

        /// <summary>
        /// Add constructor: starts from an empty model and the given link; initialSort and
        /// initialSubsort stay null, so the duplicate check runs in add mode.
        /// </summary>
        public SortSubsortRowViewModel(Autodesk.Revit.DB.Document activeDoc, EditSortSubSortRow ui, DetailSettingsViewModel viewModel, Models.RevitLinkModel revitLink)
        {
            this.detailSettingsVM = viewModel;
            this.ui = ui;
            this.SortSubData = new Models.SortSubSortRowDataModel();
            RefreshSortSubDataProperty(activeDoc, revitLink);
            ErrorMessage = "";
        }
    }
}
