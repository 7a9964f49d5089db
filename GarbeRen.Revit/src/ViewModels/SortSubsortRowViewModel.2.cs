/*
 * Backs the dialog that adds or edits one sort and subsort pair in a detail settings list. Each
 * constructor creates a fresh SortSubSortRowDataModel; the editing one copies the selected row
 * into it and records the starting pair. Both constructors then fill the sort and subsort choices
 * from the referenced document. OK is enabled only while IsSettingsGood passes, and that check
 * also writes the ErrorMessage the dialog shows. IsSettingsGood requires both values to be
 * non-empty and the pair not to duplicate another row in the parent view model's list. OK sets the
 * dialog result to true and closes the dialog; Cancel only closes it.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Helpers;
using Microsoft.VisualBasic;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using MessageBox = System.Windows.MessageBox;

namespace GarbeRen.Revit.ViewModels
{
    public class SortSubsortRowViewModel : DependencyObject
    {
        /// <summary>
        /// Both commands close this dialog, and detailSettingsVM supplies the rows checked for
        /// duplicates.
        /// </summary>
        EditSortSubSortRow ui;
        DetailSettingsViewModel detailSettingsVM;
        /// <summary>
        /// Only the editing constructor assigns the starting pair; in the adding constructor both
        /// stay null, which is how DoesSortSubsortRowExists tells the two modes apart.
        /// </summary>
        string initialSort;
        string initialSubsort;

        #region bools


        /// <summary>
        /// A plain bool field despite its name; RefreshSortSubDataProperty sets it when the
        /// reference document cannot be loaded.
        /// </summary>
        private bool CloseOnStartProperty;

        public bool CloseOnStart
        {
            get { return CloseOnStartProperty; }
            set { CloseOnStartProperty = value; }
        }




        #endregion bools
        #region strings

        public static readonly DependencyProperty ErrorMessageProperty =
            DependencyProperty.Register("ErrorMessage", typeof(string), typeof(SortSubsortRowViewModel));
        public string ErrorMessage
        {
            get
            {
                return (string)this.GetValue(ErrorMessageProperty);
            }
            set
            {
                this.SetValue(ErrorMessageProperty, value);
            }
        }
        #endregion strings


        #region views objects
        public static readonly DependencyProperty SortSubDataProperty =
            DependencyProperty.Register("SortSubData", typeof(SortSubSortRowDataModel), typeof(SortSubsortRowViewModel));
        public SortSubSortRowDataModel SortSubData
        {
            get
            {
                return (SortSubSortRowDataModel)this.GetValue(SortSubDataProperty);
            }
            set
            {
                this.SetValue(SortSubDataProperty, value);
            }
        }
        #endregion view objects

        #region commands

        #region ok command

        public ICommand OKCommand
        {
            get
            {
                // Each read of the property builds a new RelayCommand around the same two methods.
                return new RelayCommand(OKCommand_Execute, OKCommand_CanExecute);
            }
        }

        bool OKCommand_CanExecute(object obj)
        {
            // Because IsSettingsGood writes ErrorMessage, every CanExecute check also refreshes
            // the error text shown in the dialog.
            if (!IsSettingsGood())
                return false;

            return true;
        }

        void OKCommand_Execute(object obj)
        {
            string methodNameInfo = nameof(SortSubsortRowViewModel) + "."
                                                                    + nameof(OKCommand_Execute);
            Logger.LogDebug(methodNameInfo,null);
            // Marks the dialog as accepted; Cancel leaves the result unset.
            ui.DialogResult = true;
            ui.Close();
        }

        #endregion ok Command

        #region cancel command

        public ICommand CancelCommand
        {
            get
            {
                return new RelayCommand(CancelCommand_Execute, CancelCommand_CanExecute);
            }
        }

        bool CancelCommand_CanExecute(object obj)
        {
            return true;
        }

        void CancelCommand_Execute(object obj)
        {
            string methodNameInfo = nameof(SortSubsortRowViewModel) + "."
                                                                    + nameof(CancelCommand_Execute);
            Logger.LogDebug(methodNameInfo,null);
            ui.Close();
        }

        #endregion cancel Command

        #endregion commands

        #region methods 

        #region public methods
        /// <summary>
        /// Resolves the document behind the link and replaces both choice lists with new
        /// collections, so SortSubData must already be set. If the lookup throws, the error is
        /// shown and logged and the method returns normally. When the document resolved to null,
        /// the message is replaced and CloseOnStart is set.
        /// </summary>
        public void RefreshSortSubDataProperty(Document activeDoc, RevitLinkModel revitLink)
        {
            string methodNameInfo = nameof(SortSubsortRowViewModel) + "."
                                                      + nameof(RefreshSortSubDataProperty);
            Logger.LogDebug(methodNameInfo,null);
            Document? referenceDoc = ProjectTools.GetDocumentFromRevitLink(activeDoc, revitLink);

            try
            {
                // If this line throws, Subsorts keeps its previous collection, because the second
                // assignment never runs.
                SortSubData.Sorts = new ObservableCollection<string>(ProjectTools.GetSortsBySortType(referenceDoc, SortType.ViewSort));
                SortSubData.Subsorts = new ObservableCollection<string>(ProjectTools.GetSortsBySortType(referenceDoc, SortType.ViewSubsort));
            }
            catch (Exception ex)
            {
                string exMessage = ex.Message;
                if (referenceDoc == null)
                {
                    exMessage = "Cannot load detail reference project.";
                    CloseOnStart = true;
                }

                MessageBox.Show(exMessage, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                Logger.LogError("RefreshSortSubDataProperty", ex);
            }
        }
        #endregion public methods
        #region private methods 
        /// <summary>
        /// The checks run in order and the first failure wins; with both values empty, only
        /// "Invalid view sort." is shown. Passing all checks clears the message.
        /// </summary>
        private bool IsSettingsGood()
        {
            string methodNameInfo = nameof(SortSubsortRowViewModel) + "."
                                                                    + nameof(IsSettingsGood);
            Logger.LogDebug(methodNameInfo,null);
            if (string.IsNullOrEmpty(SortSubData.Sort))
            {
                ErrorMessage = "Invalid view sort.";
                return false;
            }

            if (string.IsNullOrEmpty(SortSubData.SubSort))
            {
                ErrorMessage = "Invalid view subsort.";
                return false;
            }

            if (DoesSortSubsortRowExists())
            {
                ErrorMessage = "Duplicate view sort and subsort.";
                return false;
            }

            ErrorMessage = "";
            return true;
        }

        /// <summary>
        /// Compares with ordinal, case-sensitive matching and treats null as an empty string on
        /// both sides.
        /// </summary>
        private bool DoesSortSubsortRowExists()
        {
            string methodNameInfo = nameof(SortSubsortRowViewModel) + "."
                                                                    + nameof(DoesSortSubsortRowExists);
            Logger.LogDebug(methodNameInfo,null);
            bool exists = false;
            // The query is deferred and enumerated each time Count or Any runs, so it sees the
            // list as it is at that moment.
            var query = detailSettingsVM.SortSubSortRows
                .Where(row =>
                    string.CompareOrdinal(row.Sort ?? "", SortSubData.Sort ?? "") == 0 &&
                    string.CompareOrdinal(row.SubSort ?? "", SortSubData.SubSort ?? "") == 0);

            // The row counts as being added only when both starting values are null or empty.
            bool isAdding = string.IsNullOrEmpty(initialSort) && string.IsNullOrEmpty(initialSubsort);
            if (!isAdding)
            {
                bool combinationChanged =
                    string.CompareOrdinal(initialSort ?? "", SortSubData.Sort ?? "") != 0 ||
                    string.CompareOrdinal(initialSubsort ?? "", SortSubData.SubSort ?? "") != 0;

                // For an unchanged pair, one match can be the edited row itself; with "A"/"B"
                // unchanged, one matching row passes and two fail. For a changed pair, say to
                // "A"/"C", any existing "A"/"C" row counts as a duplicate.
                if (!combinationChanged && query.Count() > 1) exists = true;
                if (combinationChanged && query.Any()) exists = true;
            }
            else
            {
                // When adding, any row with the same pair counts as a duplicate.
                if (query.Any()) exists = true;
            }

            return exists;
        }
        #endregion private methods 
        #endregion methods
        /// <summary>
        /// Constructor for editing existing sort subsort
        /// </summary>
        /// <param name="ui"></param>
        /// <param name="viewModel"></param>
        public SortSubsortRowViewModel(Document activeDoc, EditSortSubSortRow ui, DetailSettingsViewModel viewModel)
        {
            // Edits a copy of SelSortSubSortRow and records the starting pair before loading the
            // choices from SelReferenceProject.
            detailSettingsVM = viewModel;
            this.ui = ui;

            SortSubData = new SortSubSortRowDataModel();
            viewModel.SelSortSubSortRow.CopyTo(SortSubData);
            initialSort = SortSubData.Sort;
            initialSubsort = SortSubData.SubSort;
            RefreshSortSubDataProperty(activeDoc, viewModel.SelReferenceProject);

            // Set after the refresh so the dialog opens with an empty error text.
            ErrorMessage = "";
        }

        /// <summary>
        /// Parametarized constructor for adding new sort sub sort
        /// </summary>
        /// <param name="ui"></param>
        /// <param name="viewModel"></param>
        public SortSubsortRowViewModel(Document activeDoc, EditSortSubSortRow ui, DetailSettingsViewModel viewModel,
            RevitLinkModel revitLink)
        {
            // The starting pair is left null here, so the duplicate check rejects any existing
            // match.
            detailSettingsVM = viewModel;
            this.ui = ui;

            SortSubData = new SortSubSortRowDataModel();
            RefreshSortSubDataProperty(activeDoc, revitLink);

            ErrorMessage = "";
        }
    }
}
