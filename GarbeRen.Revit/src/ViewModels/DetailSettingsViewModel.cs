/*
 * Backs a WPF detail-settings dialog in a Revit add-in: the view model holds the user's choices as
 * dependency properties, fills them from a DetailSettingsModel in CopyFrom, validates them and
 * writes them back in CopyTo. Choosing a destination project closes any earlier destination
 * document, opens the new one and reloads title blocks, view titles, sorts, PDF sheet sets and
 * template sheet detail files from it. Links, units and hints come from the source document.
 * Callbacks on the template sheet and on the use-template-sheet-parameters flag refill the
 * placement fields, and the OK command is enabled only while IsSettingsGood passes.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using Microsoft.VisualBasic;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

using GarbeRen.Revit.Views;

namespace GarbeRen.Revit.ViewModels
{
    public class DetailSettingsViewModel : DependencyObject
    {
        public Document SourceDocument
        {
            get
            {
                return this.sourceDoc;
            }
        }

        /// <summary>
        /// Document the dialog was opened from; it supplies the Revit links, the display unit
        /// system for the unit fields and the settings-file path, and the detail bubble family is
        /// loaded into it.
        /// </summary>
        private Document sourceDoc;
        /// <summary>
        /// Destination project document opened by OnSelDestinationProjectChanged and closed without
        /// saving when another destination is chosen. It stays null until a destination is
        /// selected; title blocks, view titles, sorts, PDF sheet sets and sheet parameters are read
        /// from it.
        /// </summary>
        private Document destinationDoc;
        /// <summary>
        /// Path of the GarbeRen settings file for the source document. Saved settings and project
        /// files are read from it.
        /// </summary>
        public string lspecFile;
        /// <summary>
        /// Revit application taken from a UIDocument wrapped around sourceDoc in the constructor;
        /// it is passed to DetailSettingTools.OpenDestinationProject when a destination is opened.
        /// </summary>
        private UIApplication uiApp;
        /// <summary>
        /// Dialog window that the OK and Cancel commands close; only the constructor taking a
        /// window sets it.
        /// </summary>
        private DetailSettings ui;

        /// <summary>
        /// When true, OnSelTemplateSheetChanged skips RefreshTemplateSheetDetailsFiles. CopyFrom
        /// sets it when asked not to load template sheet detail files, and nothing in this class
        /// sets it back to false, so the skip lasts for the rest of this instance's life.
        /// </summary>
        private bool ignoreRefreshTemplateSheetDetailsFiles = false;

        /// <summary>
        /// FileName marker for the extra project-file entry that RefreshRevitProjectFiles appends
        /// and that SetSelDestinationProject falls back to when no saved GUID matches.
        /// </summary>
        private const string ActiveDocumentFileName = "@Active Document@";

        /// <summary>
        /// Message shown to the user. Validation writes it as a side effect, so evaluating the OK
        /// or sort-row command guards can change it; selecting a reference project clears it.
        /// </summary>
        public static readonly DependencyProperty ErrorMessageProperty =
DependencyProperty.Register("ErrorMessage", typeof(string), typeof(DetailSettingsViewModel));
        public string ErrorMessage
        {
            get
            {
                return (string)GetValue(ErrorMessageProperty);
            }
            set
            {
                SetValue(ErrorMessageProperty, value);
            }
        }

        /// <summary>
        /// Set from ProjectTools.IsFamilyLoaded in the window constructor and from the result of
        /// LoadGarbeRenFamily when the load command runs.
        /// </summary>
        public static readonly DependencyProperty IsDetailBubbleFamilyLoadedProperty =
DependencyProperty.Register("IsDetailBubbleFamilyLoaded", typeof(bool), typeof(DetailSettingsViewModel));
        public bool IsDetailBubbleFamilyLoaded
        {
            get
            {
                return (bool)GetValue(IsDetailBubbleFamilyLoadedProperty);
            }
            set
            {
                SetValue(IsDetailBubbleFamilyLoadedProperty, value);
            }
        }

        /// <summary>
        /// This flag and the four that follow are set only by RefreshFieldNotSetError, from the raw
        /// template sheet values, so they describe what the template sheet lacks rather than what
        /// the user typed.
        /// </summary>
        public static readonly DependencyProperty IsInsertionPointErrorProperty =
        DependencyProperty.Register("IsInsertionPointError", typeof(bool), typeof(DetailSettingsViewModel));
        public bool IsInsertionPointError
        {
            get
            {
                return (bool)GetValue(IsInsertionPointErrorProperty);
            }
            set
            {
                SetValue(IsInsertionPointErrorProperty, value);
            }
        }

        public static readonly DependencyProperty IsNoOfRowsErrorProperty =
        DependencyProperty.Register("IsNoOfRowsError", typeof(bool), typeof(DetailSettingsViewModel));
        public bool IsNoOfRowsError
        {
            get
            {
                return (bool)GetValue(IsNoOfRowsErrorProperty);
            }
            set
            {
                SetValue(IsNoOfRowsErrorProperty, value);
            }
        }

        public static readonly DependencyProperty IsNoOfColumnsErrorProperty =
        DependencyProperty.Register("IsNoOfColumnsError", typeof(bool), typeof(DetailSettingsViewModel));
        public bool IsNoOfColumnsError
        {
            get
            {
                return (bool)GetValue(IsNoOfColumnsErrorProperty);
            }
            set
            {
                SetValue(IsNoOfColumnsErrorProperty, value);
            }
        }

        public static readonly DependencyProperty IsAreaWidthErrorProperty =
        DependencyProperty.Register("IsAreaWidthError", typeof(bool), typeof(DetailSettingsViewModel));
        public bool IsAreaWidthError
        {
            get
            {
                return (bool)GetValue(IsAreaWidthErrorProperty);
            }
            set
            {
                SetValue(IsAreaWidthErrorProperty, value);
            }
        }

        public static readonly DependencyProperty IsAreaHeightErrorProperty =
        DependencyProperty.Register("IsAreaHeightError", typeof(bool), typeof(DetailSettingsViewModel));
        public bool IsAreaHeightError
        {
            get
            {
                return (bool)GetValue(IsAreaHeightErrorProperty);
            }
            set
            {
                SetValue(IsAreaHeightErrorProperty, value);
            }
        }

        /// <summary>
        /// Rebuilt as a new collection by RefreshRevitLinks from the links of sourceDoc, or of the
        /// document passed to CopyFrom.
        /// </summary>
        public static readonly DependencyProperty ReferenceProjectsProperty =
        DependencyProperty.Register("ReferenceProjects", typeof(ObservableCollection<GarbeRen.Revit.Models.RevitLinkModel>), typeof(DetailSettingsViewModel));
        public ObservableCollection<GarbeRen.Revit.Models.RevitLinkModel> ReferenceProjects
        {
            get
            {
                return (ObservableCollection<GarbeRen.Revit.Models.RevitLinkModel>)GetValue(ReferenceProjectsProperty);
            }
            set
            {
                SetValue(ReferenceProjectsProperty, value);
            }
        }

        /// <summary>
        /// Changing the selection runs OnSelReferenceProjectChanged, which clears ErrorMessage. The
        /// selection is validated by IsSelReferenceProjectGood and saved as its FilePath.
        /// </summary>
        public static readonly DependencyProperty SelReferenceProjectProperty =
        DependencyProperty.Register("SelReferenceProject", typeof(GarbeRen.Revit.Models.RevitLinkModel), typeof(DetailSettingsViewModel), new FrameworkPropertyMetadata(
        new PropertyChangedCallback(OnSelReferenceProjectChanged)));
        public GarbeRen.Revit.Models.RevitLinkModel SelReferenceProject
        {
            get
            {
                return (GarbeRen.Revit.Models.RevitLinkModel)GetValue(SelReferenceProjectProperty);
            }
            set
            {
                SetValue(SelReferenceProjectProperty, value);
            }
        }

        /// <summary>
        /// Title block types of the destination document, replaced wholesale by RefreshTitleBlock.
        /// Rebuilding the list does not touch SelTemplateSheet; CopyFrom re-selects the saved sheet
        /// by UniqueId.
        /// </summary>
        public static readonly DependencyProperty TemplateSheetsProperty =
        DependencyProperty.Register("TemplateSheets", typeof(ObservableCollection<FamilySymbol>), typeof(DetailSettingsViewModel));
        public ObservableCollection<FamilySymbol> TemplateSheets
        {
            get
            {
                return (ObservableCollection<FamilySymbol>)GetValue(TemplateSheetsProperty);
            }
            set
            {
                SetValue(TemplateSheetsProperty, value);
            }
        }

        /// <summary>
        /// Changing the selected title block reloads the placement fields from it when
        /// UseTemplateSheetParameters is on and recomputes the field-not-set flags. Unless
        /// ignoreRefreshTemplateSheetDetailsFiles is set, it also rebuilds the template sheet
        /// detail files for the new sheet.
        /// </summary>
        public static readonly DependencyProperty SelTemplateSheetProperty =
        DependencyProperty.Register("SelTemplateSheet", typeof(FamilySymbol), typeof(DetailSettingsViewModel), new FrameworkPropertyMetadata(
        new PropertyChangedCallback(OnSelTemplateSheetChanged)));
        public FamilySymbol SelTemplateSheet
        {
            get
            {
                return (FamilySymbol)GetValue(SelTemplateSheetProperty);
            }
            set
            {
                SetValue(SelTemplateSheetProperty, value);
            }
        }

        public static readonly DependencyProperty TemplateViewTitlesProperty =
        DependencyProperty.Register("TemplateViewTitles", typeof(ObservableCollection<ElementType>), typeof(DetailSettingsViewModel));
        public ObservableCollection<ElementType> TemplateViewTitles
        {
            get
            {
                return (ObservableCollection<ElementType>)GetValue(TemplateViewTitlesProperty);
            }
            set
            {
                SetValue(TemplateViewTitlesProperty, value);
            }
        }

        public static readonly DependencyProperty SelTemplateViewTitleProperty =
        DependencyProperty.Register("SelTemplateViewTitle", typeof(ElementType), typeof(DetailSettingsViewModel));
        public ElementType SelTemplateViewTitle
        {
            get
            {
                return (ElementType)GetValue(SelTemplateViewTitleProperty);
            }
            set
            {
                SetValue(SelTemplateViewTitleProperty, value);
            }
        }

        /// <summary>
        /// Toggling this flag changes where the placement fields come from: off reloads the saved
        /// values from the settings file, on reads them from the selected template sheet.
        /// </summary>
        public static readonly DependencyProperty UseTemplateSheetParametersProperty =
        DependencyProperty.Register("UseTemplateSheetParameters", typeof(bool), typeof(DetailSettingsViewModel), new FrameworkPropertyMetadata(
        new PropertyChangedCallback(OnUseTemplateSheetParametersChanged)));
        public bool UseTemplateSheetParameters
        {
            get
            {
                return (bool)GetValue(UseTemplateSheetParametersProperty);
            }
            set
            {
                SetValue(UseTemplateSheetParametersProperty, value);
            }
        }

        public static readonly DependencyProperty ReplaceAllExistingDetailsProperty =
        DependencyProperty.Register("ReplaceAllExistingDetails", typeof(bool), typeof(DetailSettingsViewModel));
        public bool ReplaceAllExistingDetails
        {
            get
            {
                return (bool)GetValue(ReplaceAllExistingDetailsProperty);
            }
            set
            {
                SetValue(ReplaceAllExistingDetailsProperty, value);
            }
        }

        public static readonly DependencyProperty RemoveAllUnassignedDetailsDetailBubblesProperty =
        DependencyProperty.Register("RemoveAllUnassignedDetailsDetailBubbles", typeof(bool), typeof(DetailSettingsViewModel));
        public bool RemoveAllUnassignedDetailsDetailBubbles
        {
            get
            {
                return (bool)GetValue(RemoveAllUnassignedDetailsDetailBubblesProperty);
            }
            set
            {
                SetValue(RemoveAllUnassignedDetailsDetailBubblesProperty, value);
            }
        }

        /// <summary>
        /// X, Y, AreaWidth, AreaHeight and the two title values are UnitViewModel instances rather
        /// than numbers. CopyFrom replaces them with new instances, which is why it calls
        /// SetTitleHints again afterwards.
        /// </summary>
        public static readonly DependencyProperty XProperty =
        DependencyProperty.Register("X", typeof(UnitViewModel), typeof(DetailSettingsViewModel));
        public UnitViewModel X
        {
            get
            {
                return (UnitViewModel)GetValue(XProperty);
            }
            set
            {
                SetValue(XProperty, value);
            }
        }

        public static readonly DependencyProperty YProperty =
        DependencyProperty.Register("Y", typeof(UnitViewModel), typeof(DetailSettingsViewModel));
        public UnitViewModel Y
        {
            get
            {
                return (UnitViewModel)GetValue(YProperty);
            }
            set
            {
                SetValue(YProperty, value);
            }
        }

        /// <summary>
        /// Row and column counts are kept as text so that any input can be held. IsSettingsGood
        /// accepts only whole numbers of at least 1, and CopyTo turns them into integers with
        /// Conversion.Val.
        /// </summary>
        public static DependencyProperty NoOfRowsProperty =
        DependencyProperty.Register("NoOfRows", typeof(string), typeof(DetailSettingsViewModel));
        public string NoOfRows
        {
            get
            {
                return (string)GetValue(NoOfRowsProperty);
            }
            set
            {
                SetValue(NoOfRowsProperty, value);
            }
        }

        public static DependencyProperty NoOfColumnsProperty =
        DependencyProperty.Register("NoOfColumns", typeof(string), typeof(DetailSettingsViewModel));
        public string NoOfColumns
        {
            get
            {
                return (string)GetValue(NoOfColumnsProperty);
            }
            set
            {
                SetValue(NoOfColumnsProperty, value);
            }
        }

        public static readonly DependencyProperty AreaWidthProperty =
        DependencyProperty.Register("AreaWidth", typeof(UnitViewModel), typeof(DetailSettingsViewModel));
        public UnitViewModel AreaWidth
        {
            get
            {
                return (UnitViewModel)GetValue(AreaWidthProperty);
            }
            set
            {
                SetValue(AreaWidthProperty, value);
            }
        }

        public static readonly DependencyProperty AreaHeightProperty =
        DependencyProperty.Register("AreaHeight", typeof(UnitViewModel), typeof(DetailSettingsViewModel));
        public UnitViewModel AreaHeight
        {
            get
            {
                return (UnitViewModel)GetValue(AreaHeightProperty);
            }
            set
            {
                SetValue(AreaHeightProperty, value);
            }
        }

        public static readonly DependencyProperty SheetSortsProperty =
        DependencyProperty.Register("SheetSorts", typeof(ObservableCollection<string>), typeof(DetailSettingsViewModel));
        public ObservableCollection<string> SheetSorts
        {
            get
            {
                return (ObservableCollection<string>)GetValue(SheetSortsProperty);
            }
            set
            {
                SetValue(SheetSortsProperty, value);
            }
        }

        public static readonly DependencyProperty SheetSubsortsProperty =
        DependencyProperty.Register("SheetSubsorts", typeof(ObservableCollection<string>), typeof(DetailSettingsViewModel));
        public ObservableCollection<string> SheetSubsorts
        {
            get
            {
                return (ObservableCollection<string>)GetValue(SheetSubsortsProperty);
            }
            set
            {
                SetValue(SheetSubsortsProperty, value);
            }
        }

        /// <summary>
        /// Default sort, subsort, sheet name and initial sheet number, saved to the model's
        /// SheetSort, SheetSubsort, SheetName and SheetNumber. It is created once in the
        /// constructor around the SheetSorts and SheetSubsorts collections, and afterwards only its
        /// members change; an empty SheetName fails validation.
        /// </summary>
        public static readonly DependencyProperty DefaultSortSubDataProperty =
        DependencyProperty.Register("DefaultSortSubData", typeof(GarbeRen.Revit.Models.SortSubSortRowDataModel), typeof(DetailSettingsViewModel));
        public GarbeRen.Revit.Models.SortSubSortRowDataModel DefaultSortSubData
        {
            get
            {
                return (GarbeRen.Revit.Models.SortSubSortRowDataModel)GetValue(DefaultSortSubDataProperty);
            }
            set
            {
                SetValue(DefaultSortSubDataProperty, value);
            }
        }

        public static readonly DependencyProperty GroupDetailsBySortProperty =
        DependencyProperty.Register("GroupDetailsBySort", typeof(bool), typeof(DetailSettingsViewModel));
        public bool GroupDetailsBySort
        {
            get
            {
                return (bool)GetValue(GroupDetailsBySortProperty);
            }
            set
            {
                SetValue(GroupDetailsBySortProperty, value);
            }
        }

        /// <summary>
        /// Extra sort rows edited through the add, edit and delete commands. CopyTo hands these
        /// same row objects to the model, and CopyFrom appends the model's rows without clearing
        /// first.
        /// </summary>
        public static readonly DependencyProperty SortSubSortRowsProperty =
        DependencyProperty.Register("SortSubSortRows", typeof(ObservableCollection<GarbeRen.Revit.Models.SortSubSortRowDataModel>), typeof(DetailSettingsViewModel));
        public ObservableCollection<GarbeRen.Revit.Models.SortSubSortRowDataModel> SortSubSortRows
        {
            get
            {
                return (ObservableCollection<GarbeRen.Revit.Models.SortSubSortRowDataModel>)GetValue(SortSubSortRowsProperty);
            }
            set
            {
                SetValue(SortSubSortRowsProperty, value);
            }
        }

        public static readonly DependencyProperty SelSortSubSortRowProperty =
        DependencyProperty.Register("SelSortSubSortRow", typeof(GarbeRen.Revit.Models.SortSubSortRowDataModel), typeof(DetailSettingsViewModel));
        public GarbeRen.Revit.Models.SortSubSortRowDataModel SelSortSubSortRow
        {
            get
            {
                return (GarbeRen.Revit.Models.SortSubSortRowDataModel)GetValue(SelSortSubSortRowProperty);
            }
            set
            {
                SetValue(SelSortSubSortRowProperty, value);
            }
        }

        /// <summary>
        /// Template sheet detail files for the destination. A file belongs to a title block through
        /// its TemplateSheetUniqueId, and RefreshTemplateSheetDetailsFiles makes sure the selected
        /// sheet has one.
        /// </summary>
        public static readonly DependencyProperty TemplateSheetDetailsFilesProperty =
        DependencyProperty.Register("TemplateSheetDetailsFiles", typeof(ObservableCollection<GarbeRen.Revit.Models.TemplateSheetDetailsFile>), typeof(DetailSettingsViewModel));
        public ObservableCollection<GarbeRen.Revit.Models.TemplateSheetDetailsFile> TemplateSheetDetailsFiles
        {
            get
            {
                return (ObservableCollection<GarbeRen.Revit.Models.TemplateSheetDetailsFile>)GetValue(TemplateSheetDetailsFilesProperty);
            }
            set
            {
                SetValue(TemplateSheetDetailsFilesProperty, value);
            }
        }

        public static readonly DependencyProperty SelTemplateSheetDetailsFileProperty =
        DependencyProperty.Register("SelTemplateSheetDetailsFile", typeof(GarbeRen.Revit.Models.TemplateSheetDetailsFile), typeof(DetailSettingsViewModel));
        public GarbeRen.Revit.Models.TemplateSheetDetailsFile SelTemplateSheetDetailsFile
        {
            get
            {
                return (GarbeRen.Revit.Models.TemplateSheetDetailsFile)GetValue(SelTemplateSheetDetailsFileProperty);
            }
            set
            {
                SetValue(SelTemplateSheetDetailsFileProperty, value);
            }
        }

        /// <summary>
        /// Destination candidates read from the settings file, plus the active-document entry that
        /// RefreshRevitProjectFiles adds last.
        /// </summary>
        public static readonly DependencyProperty ProjectFilesProperty =
        DependencyProperty.Register("ProjectFiles", typeof(ObservableCollection<RevitProjectFile>), typeof(DetailSettingsViewModel));
        public ObservableCollection<RevitProjectFile> ProjectFiles
        {
            get
            {
                return (ObservableCollection<RevitProjectFile>)GetValue(ProjectFilesProperty);
            }
            set
            {
                SetValue(ProjectFilesProperty, value);
            }
        }

        /// <summary>
        /// Selecting a destination project opens that document and reloads every
        /// destination-dependent list through OnSelDestinationProjectChanged. The callback fires
        /// only when the value actually changes, so re-selecting the same entry does not reopen it.
        /// </summary>
        public static readonly DependencyProperty SelDestinationProjectProperty =
        DependencyProperty.Register("SelDestinationProject", typeof(RevitProjectFile), typeof(DetailSettingsViewModel), new FrameworkPropertyMetadata(
        (new PropertyChangedCallback(OnSelDestinationProjectChanged))));
        public RevitProjectFile SelDestinationProject
        {
            get
            {
                return (RevitProjectFile)GetValue(SelDestinationProjectProperty);
            }
            set
            {
                SetValue(SelDestinationProjectProperty, value);
            }
        }

        public static readonly DependencyProperty TitleVerticalSpaceProperty =
        DependencyProperty.Register("TitleVerticalSpace", typeof(UnitViewModel), typeof(DetailSettingsViewModel));
        public UnitViewModel TitleVerticalSpace
        {
            get
            {
                return (UnitViewModel)GetValue(TitleVerticalSpaceProperty);
            }
            set
            {
                SetValue(TitleVerticalSpaceProperty, value);
            }
        }

        public static readonly DependencyProperty TitleHorizontalOffsetProperty =
        DependencyProperty.Register("TitleHorizontalOffset", typeof(UnitViewModel), typeof(DetailSettingsViewModel));
        public UnitViewModel TitleHorizontalOffset
        {
            get
            {
                return (UnitViewModel)GetValue(TitleHorizontalOffsetProperty);
            }
            set
            {
                SetValue(TitleHorizontalOffsetProperty, value);
            }
        }

        public static readonly DependencyProperty AvailablePDFOutputSheetSetsProperty =
            DependencyProperty.Register("AvailablePDFOutputSheetSets", typeof(ObservableCollection<GarbeRen.Revit.Models.PDFOutputSheetSetRow>), typeof(DetailSettingsViewModel));
        /// <summary>
        /// PDF Output Sheet Sets that can be selected per-project.
        /// </summary>
        public ObservableCollection<GarbeRen.Revit.Models.PDFOutputSheetSetRow> AvailablePDFOutputSheetSets
        {
            get
            {
                return (ObservableCollection<GarbeRen.Revit.Models.PDFOutputSheetSetRow>)GetValue(AvailablePDFOutputSheetSetsProperty);
            }
            set
            {
                SetValue(AvailablePDFOutputSheetSetsProperty, value);
            }
        }

        /// <summary>
        /// Each read creates a new RelayCommand. Its guard runs the full IsSettingsGood validation,
        /// so OK stays disabled, and ErrorMessage names the first failing field, until all settings
        /// are valid.
        /// </summary>
        public ICommand OKCommand
        {
            get
            {
                return new RelayCommand(OKCommand_Execute, OKCommand_CanExecute);
            }
        }

        private bool OKCommand_CanExecute(object obj)
        {
            if (!IsSettingsGood()) return false;
            return true;
        }

        private void OKCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(DetailSettingsViewModel)}.{nameof(OKCommand_Execute)}");
            // Setting DialogResult to true before closing lets the code that showed the dialog
            // tell OK from Cancel; Cancel closes without setting it.
            ui.DialogResult = true;
            ui.Close();
        }


        public ICommand CancelCommand
        {
            get
            {
                return new RelayCommand(CancelCommand_Execute, CancelCommand_CanExecute);
            }
        }

        private bool CancelCommand_CanExecute(object obj)
        {
            return true;
        }

        private void CancelCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(DetailSettingsViewModel)}.{nameof(CancelCommand_Execute)}");
            ui.Close();
        }


        public ICommand AddSortSubsortCommand
        {
            get
            {
                return new RelayCommand(AddSortSubsortCommand_Execute, AddSortSubsortCommand_CanExecute);
            }
        }

        private bool AddSortSubsortCommand_CanExecute(object obj)
        {
            if (!IsSelReferenceProjectGood()) return false;
            return true;
        }

        /// <summary>
        /// Opens the sort-row editor for the source document and the selected reference project.
        /// The editor's view model is read from the window's DataContext, and its SortSubData
        /// becomes a new row only when ShowDialog returns true; a false or null result adds
        /// nothing.
        /// </summary>
        private void AddSortSubsortCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(DetailSettingsViewModel)}.{nameof(AddSortSubsortCommand_Execute)}");
            var window = new EditSortSubSortRow(sourceDoc, this, SelReferenceProject);
            var vm = window.DataContext as SortSubsortRowViewModel;
            if (window.ShowDialog() == true)
            {
                SortSubSortRows.Add(vm.SortSubData);
            }
        }


        public ICommand DeleteSortSubsortCommand
        {
            get
            {
                return new RelayCommand(DeleteSortSubsortCommand_Execute, DeleteSortSubsortCommand_CanExecute);
            }
        }

        private bool DeleteSortSubsortCommand_CanExecute(object obj)
        {
            if (this.SelSortSubSortRow != null)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Removes the selected row object from SortSubSortRows and clears the selection, so the
        /// delete and edit guards turn false until another row is picked.
        /// </summary>
        private void DeleteSortSubsortCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(DetailSettingsViewModel)}.{nameof(DeleteSortSubsortCommand_Execute)}");
            if (this.SelSortSubSortRow != null)
            {
                SortSubSortRows.Remove(this.SelSortSubSortRow);
                this.SelSortSubSortRow = null;
            }
        }

        public ICommand EditSortSubsortCommand
        {
            get
            {
                return new RelayCommand(EditSortSubsortCommand_Execute, EditSortSubsortCommand_CanExecute);
            }
        }

        private bool EditSortSubsortCommand_CanExecute(object obj)
        {
            if (!IsSelReferenceProjectGood()) return false;
            if (this.SelSortSubSortRow != null)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Edits in place: on OK the editor's data is copied into the selected row object, so the
        /// row keeps its position and identity in SortSubSortRows. Cancelling leaves the row
        /// unchanged.
        /// </summary>
        private void EditSortSubsortCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(DetailSettingsViewModel)}.{nameof(EditSortSubsortCommand_Execute)}");
            if (this.SelSortSubSortRow == null) return;
            var window = new EditSortSubSortRow(sourceDoc, this);
            var vm = window.DataContext as SortSubsortRowViewModel;
            if (window.ShowDialog() == true)
            {
                vm.SortSubData.CopyTo(this.SelSortSubSortRow);
            }
        }

        public ICommand LoadDetailBubbleFamilyCommand
        {
            get
            {
                return new RelayCommand(LoadDetailBubbleFamilyCommand_Execute, LoadDetailBubbleFamilyCommand_CanExecute);
            }
        }

        private bool LoadDetailBubbleFamilyCommand_CanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Passes the family name, subfolder name and description to LoadGarbeRenFamily for the
        /// source document, and stores the returned flag in IsDetailBubbleFamilyLoaded. The family
        /// name must match the one the window constructor checks with IsFamilyLoaded.
        /// </summary>
        private void LoadDetailBubbleFamilyCommand_Execute(object obj)
        {
            Logger.LogDebug($"{nameof(DetailSettingsViewModel)}.{nameof(LoadDetailBubbleFamilyCommand_Execute)}");
            var aDetailBubbleFile = "DetailBubble(GarbeRen)";
            var aSubFolderName = "Detail Bubble Family";
            var aFamilyDescription = "Use this family to designate detailed properties to bubble.";

            IsDetailBubbleFamilyLoaded = ProjectTools.LoadGarbeRenFamily(sourceDoc, aDetailBubbleFile, aSubFolderName, aFamilyDescription);
        }

        /// <summary>
        /// Runs whenever SelDestinationProject changes to a different value. It closes the
        /// previously opened destination and opens the new one. On success it rebuilds every list
        /// that depends on the destination, then reapplies the saved PDF sheet-set choices and
        /// template sheet detail files read from the settings file.
        /// </summary>
        private static void OnSelDestinationProjectChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(DetailSettingsViewModel)}.{nameof(OnSelDestinationProjectChanged)}");
            var viewModel = (DetailSettingsViewModel)d;
            DetailSettingsModel model;

            try
            {
                // Close(false) discards unsaved changes in the previous destination before a new
                // one replaces it. Failures are logged or ignored, and the new destination is
                // opened anyway.
                if (viewModel.destinationDoc != null) viewModel.destinationDoc.Close(false);
            }
            catch (Autodesk.Revit.Exceptions.InvalidOperationException)
            {
                // Do Nothing - this is a Revit bug where when closing a document it can throw an exception but succeed anyway.
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }
            // The view model itself is passed along with the settings-file path. A null result
            // leaves destinationDoc null and every list as it was.
            viewModel.destinationDoc = DetailSettingTools.OpenDestinationProject(viewModel.uiApp, viewModel.lspecFile, viewModel);
            if (viewModel.destinationDoc == null)
            {
                Logger.LogWarning($"{nameof(DetailSettingsViewModel)}.{nameof(OnSelDestinationProjectChanged)}: OpenDestinationProject returned Nothing");
            }
            else
            {
                // Title blocks and view titles are replaced outright, whereas the two sort
                // refreshes merge destination values into the lists first loaded from the source
                // document.
                viewModel.RefreshTitleBlock();
                viewModel.RefreshViewTitles();
                viewModel.RefreshSheetSortsSubsorts(SortType.SheetSort);
                viewModel.RefreshSheetSortsSubsorts(SortType.SheetSubsort);
                // The sheet-set rows must exist before ApplyPDFOutputSheetSetSelection marks the
                // saved ones, so the refresh comes first. The settings are read from the settings
                // file here, not from any model passed to CopyFrom.
                viewModel.RefreshAvailablePDFOutputSheetSets();
                model = DetailSettingTools.GetDetailSettings(viewModel.lspecFile);
                viewModel.ApplyPDFOutputSheetSetSelection(model);
                viewModel.RefreshTemplateSheetDetailsFiles(model.TemplateSheetDetailsFiles);
            }
        }

        /// <summary>
        /// Runs when the flag changes value. It first clears all five field-not-set flags, because
        /// RefreshFieldNotSetError without an argument only resets them, and then refills the
        /// placement fields from the chosen source.
        /// </summary>
        private static void OnUseTemplateSheetParametersChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(DetailSettingsViewModel)}.{nameof(OnUseTemplateSheetParametersChanged)}");
            var viewModel = (DetailSettingsViewModel)d;
            viewModel.RefreshFieldNotSetError(null);

            //use detail parameters instead of template sheet parameters
            if (!viewModel.UseTemplateSheetParameters)
            {
                // Saved settings hold lengths in inches, and each is converted to the source
                // document's display units before being shown. Row and column counts are copied as
                // text with no conversion.
                DetailSettingsModel model = DetailSettingTools.GetDetailSettings(viewModel.lspecFile);
                viewModel.X.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(model.X, viewModel.sourceDoc.DisplayUnitSystem, UnitTypeId.Millimeters);
                viewModel.Y.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(model.Y, viewModel.sourceDoc.DisplayUnitSystem, UnitTypeId.Millimeters);
                viewModel.NoOfColumns = model.NoOfColumns.ToString();
                viewModel.NoOfRows = model.NoOfRows.ToString();
                viewModel.AreaHeight.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(model.AreaHeight, viewModel.sourceDoc.DisplayUnitSystem, UnitTypeId.Millimeters);
                viewModel.AreaWidth.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(model.AreaWidth, viewModel.sourceDoc.DisplayUnitSystem, UnitTypeId.Millimeters);
            }
            else //populate template sheet parameters
            {
                // Reads the same six values from the selected title block and recomputes the
                // field-not-set flags for it.
                GetFieldFromSelTemplateSheet(viewModel);
            }
        }

        /// <summary>
        /// Runs when the chosen title block changes. The flags are cleared first, so that with
        /// UseTemplateSheetParameters off a sheet change shows no stale errors from the previous
        /// sheet.
        /// </summary>
        private static void OnSelTemplateSheetChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(DetailSettingsViewModel)}.{nameof(OnSelTemplateSheetChanged)}");
            var viewModel = (DetailSettingsViewModel)d;
            viewModel.RefreshFieldNotSetError(null);
            GetFieldFromSelTemplateSheet(viewModel);

            // Skipped while ignoreRefreshTemplateSheetDetailsFiles is true. Otherwise the detail
            // file list is re-synced, with no saved list, to the newly selected sheet's
            // parameters.
            if (!viewModel.ignoreRefreshTemplateSheetDetailsFiles) viewModel.RefreshTemplateSheetDetailsFiles(null);
        }

        /// <summary>
        /// Does nothing unless UseTemplateSheetParameters is on. It reads counts, area size and
        /// insertion point from named parameters of SelTemplateSheet, parses the four lengths,
        /// converts them according to the document unit systems, and finally refreshes the
        /// field-not-set flags.
        /// </summary>
        private static void GetFieldFromSelTemplateSheet(DetailSettingsViewModel viewModel)
        {
            Logger.LogDebug($"{nameof(DetailSettingsViewModel)}.{nameof(GetFieldFromSelTemplateSheet)}");
            //getting from template sheet parameters and if destination document we set the measurements based on display type
            if (viewModel.UseTemplateSheetParameters)
            {
                // Counts are copied as the raw parameter text, so a blank or non-numeric value
                // lands in the field unchanged and is rejected later by IsSettingsGood.
                viewModel.NoOfColumns = DetailSettingTools.GetPropertyOfTemplateSheet(viewModel.SelTemplateSheet, "Detail Columns");
                viewModel.NoOfRows = DetailSettingTools.GetPropertyOfTemplateSheet(viewModel.SelTemplateSheet, "Detail Rows");

                string aValue;
                double doubleVal;

                aValue = DetailSettingTools.GetPropertyOfTemplateSheet(viewModel.SelTemplateSheet, "Detail Area Height");
                // double.TryParse uses the current culture's number format. Any text it cannot
                // read, including a missing value, becomes 0, and for width and height that then
                // fails the at-least-1 check in IsSettingsGood.
                if (double.TryParse(aValue, out doubleVal)) viewModel.AreaHeight.UserInputTypeDouble = doubleVal; else viewModel.AreaHeight.UserInputTypeDouble = 0;

                aValue = DetailSettingTools.GetPropertyOfTemplateSheet(viewModel.SelTemplateSheet, "Detail Area Width");
                if (double.TryParse(aValue, out doubleVal)) viewModel.AreaWidth.UserInputTypeDouble = doubleVal; else viewModel.AreaWidth.UserInputTypeDouble = 0;

                aValue = DetailSettingTools.GetPropertyOfTemplateSheet(viewModel.SelTemplateSheet, "Detail Insertion Point X");
                if (double.TryParse(aValue, out doubleVal)) viewModel.X.UserInputTypeDouble = doubleVal; else viewModel.X.UserInputTypeDouble = 0;

                aValue = DetailSettingTools.GetPropertyOfTemplateSheet(viewModel.SelTemplateSheet, "Detail Insertion Point Y");
                if (double.TryParse(aValue, out doubleVal)) viewModel.Y.UserInputTypeDouble = doubleVal; else viewModel.Y.UserInputTypeDouble = 0;

                // With a metric destination, the parsed values are converted from inches into the
                // source document's display units. With no destination or a non-metric one, they
                // are converted from millimetres to inches only when the source is metric, and are
                // left as parsed when neither document is metric.
                if (viewModel.destinationDoc != null && viewModel.destinationDoc.DisplayUnitSystem == DisplayUnit.METRIC)
                {
                    //assume template parameters measured in inch
                    viewModel.AreaHeight.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(viewModel.AreaHeight.UserInputTypeDouble, viewModel.sourceDoc.DisplayUnitSystem, UnitTypeId.Millimeters);
                    viewModel.AreaWidth.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(viewModel.AreaWidth.UserInputTypeDouble, viewModel.sourceDoc.DisplayUnitSystem, UnitTypeId.Millimeters);
                    viewModel.X.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(viewModel.X.UserInputTypeDouble, viewModel.sourceDoc.DisplayUnitSystem, UnitTypeId.Millimeters);
                    viewModel.Y.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(viewModel.Y.UserInputTypeDouble, viewModel.sourceDoc.DisplayUnitSystem, UnitTypeId.Millimeters);
                }
                else //source or dest has to be metric
                {
                    // Example: the destination is not metric, the source is metric, and the
                    // template's Detail Area Width text is 254. It parses to 254, and
                    // UnitUtils.Convert from millimetres to inches gives 10.
                    if (viewModel.sourceDoc.DisplayUnitSystem == DisplayUnit.METRIC)
                    {
                        viewModel.AreaHeight.UserInputTypeDouble = UnitUtils.Convert(viewModel.AreaHeight.UserInputTypeDouble, UnitTypeId.Millimeters, UnitTypeId.Inches);
                        viewModel.AreaWidth.UserInputTypeDouble = UnitUtils.Convert(viewModel.AreaWidth.UserInputTypeDouble, UnitTypeId.Millimeters, UnitTypeId.Inches);
                        viewModel.X.UserInputTypeDouble = UnitUtils.Convert(viewModel.X.UserInputTypeDouble, UnitTypeId.Millimeters, UnitTypeId.Inches);
                        viewModel.Y.UserInputTypeDouble = UnitUtils.Convert(viewModel.Y.UserInputTypeDouble, UnitTypeId.Millimeters, UnitTypeId.Inches);
                    }
                }

                // Passing the view model turns the flag checks on. They read the template sheet's
                // raw text again, independent of the converted values just stored.
                viewModel.RefreshFieldNotSetError(viewModel);
            }
        }

        /// <summary>
        /// Only clears ErrorMessage; the new selection is validated the next time
        /// IsSelReferenceProjectGood runs.
        /// </summary>
        private static void OnSelReferenceProjectChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(DetailSettingsViewModel)}.{nameof(OnSelReferenceProjectChanged)}");
            var viewModel = (DetailSettingsViewModel)d;
            viewModel.ErrorMessage = "";
        }

        /// <summary>
        /// Always resets all five flags first. The checks run only when a view model is passed and
        /// UseTemplateSheetParameters is on, so calling it with null simply clears the flags. The
        /// parameters come from the passed view model's SelTemplateSheet, while the flags are set
        /// on this instance.
        /// </summary>
        private void RefreshFieldNotSetError(DetailSettingsViewModel viewModel = null)
        {
            Logger.LogDebug($"{nameof(DetailSettingsViewModel)}.{nameof(RefreshFieldNotSetError)}");
            IsInsertionPointError = false;
            IsNoOfColumnsError = false;
            IsNoOfRowsError = false;
            IsAreaHeightError = false;
            IsAreaWidthError = false;

            if (UseTemplateSheetParameters && viewModel != null)
            {
                var aNoOfColumns = DetailSettingTools.GetPropertyOfTemplateSheet(viewModel.SelTemplateSheet, "Detail Columns");
                var aDetailAreaHeight = DetailSettingTools.GetPropertyOfTemplateSheet(viewModel.SelTemplateSheet, "Detail Area Height");
                var aNoOfRows = DetailSettingTools.GetPropertyOfTemplateSheet(viewModel.SelTemplateSheet, "Detail Rows");
                var aDetailAreaWidth = DetailSettingTools.GetPropertyOfTemplateSheet(viewModel.SelTemplateSheet, "Detail Area Width");
                var aDetailInsertionPointX = DetailSettingTools.GetPropertyOfTemplateSheet(viewModel.SelTemplateSheet, "Detail Insertion Point X");
                var aDetailInsertionPointY = DetailSettingTools.GetPropertyOfTemplateSheet(viewModel.SelTemplateSheet, "Detail Insertion Point Y");

                // A count or area value is treated as not set when it is empty or exactly the text
                // 0; a value written as 0.0 is not flagged here.
                if (aNoOfRows == "0" || string.IsNullOrEmpty(aNoOfRows)) IsNoOfRowsError = true;
                if (aNoOfColumns == "0" || string.IsNullOrEmpty(aNoOfColumns)) IsNoOfColumnsError = true;
                if (aDetailAreaWidth == "0" || string.IsNullOrEmpty(aDetailAreaWidth)) IsAreaWidthError = true;
                if (aDetailAreaHeight == "0" || string.IsNullOrEmpty(aDetailAreaHeight)) IsAreaHeightError = true;
                // The insertion point is flagged only when X or Y is blank. A coordinate of 0 is
                // accepted, unlike a zero count or area.
                if (string.IsNullOrEmpty(aDetailInsertionPointX) || string.IsNullOrEmpty(aDetailInsertionPointY)) IsInsertionPointError = true;
            }
        }

        /// <summary>
        /// Rebuilds the sheet-set rows from the destination document. The list is cleared even when
        /// there is no destination, so it ends up empty in that case. AvailablePDFOutputSheetSets
        /// must already exist; both constructors create it.
        /// </summary>
        public void RefreshAvailablePDFOutputSheetSets()
        {
            Logger.LogDebug($"{nameof(DetailSettingsViewModel)}.{nameof(RefreshAvailablePDFOutputSheetSets)}");
            AvailablePDFOutputSheetSets.Clear();
            if (destinationDoc == null) return;

            foreach (var lotJobSheetSet in SettingTools.GetLotJobSheetSets(destinationDoc))
            {
                // Entries without a view sheet set are skipped. Each kept set becomes one row that
                // lists its sheets in the set's own order, leaving out views that are not sheets.
                if (lotJobSheetSet.ViewSheetSet == null) continue;
                var sheetRow = new PDFOutputSheetSetRow()
                {
                    SheetSetName = lotJobSheetSet.ViewSheetSet.Name
                };
                // If reading the set's views fails part way through, a warning is logged and the
                // row is still added with the sheets listed before the failure, so the set stays
                // selectable.
                try
                {
                    foreach (var viewEl in lotJobSheetSet.ViewSheetSet.OrderedViewList)
                    {
                        var sheet = viewEl as ViewSheet;
                        if (sheet == null) continue;
                        sheetRow.AddSheet(sheet.SheetNumber, sheet.Name);
                    }
                }
                catch (Exception ex)
                {
                    Logger.LogWarning($"{nameof(RefreshAvailablePDFOutputSheetSets)}: could not list sheets " + $"for '{sheetRow.SheetSetName}' - {ex.Message}");
                }
                AvailablePDFOutputSheetSets.Add(sheetRow);
            }
        }

        /// <summary>
        /// Marks the rows that appear in the saved settings and restores their insert position and
        /// anchor sheet; every other row is unchecked. Saved entries whose set is not in the
        /// destination get no row and are dropped, and CopyTo, which writes only from rows, will
        /// not save them again.
        /// </summary>
        public void ApplyPDFOutputSheetSetSelection(DetailSettingsModel model)
        {
            Logger.LogDebug($"{nameof(DetailSettingsViewModel)}.{nameof(ApplyPDFOutputSheetSetSelection)}");
            // Names are matched case-insensitively. Null settings and empty names are skipped, and
            // when two saved entries share a name the later one wins. A null model or list leaves
            // the dictionary empty, which unchecks every row.
            var selectedSettings = new Dictionary<string, PDFOutputSheetSetSetting>(StringComparer.OrdinalIgnoreCase);
            if (model?.PDFOutputSheetSets != null)
            {
                foreach (var setting in model.PDFOutputSheetSets)
                {
                    if (setting == null || string.IsNullOrEmpty(setting.SheetSetName)) continue;
                    selectedSettings[setting.SheetSetName] = setting;
                }
            }

            foreach (var sheetSetRow in AvailablePDFOutputSheetSets)
            {
                PDFOutputSheetSetSetting setting = null;
                if (selectedSettings.TryGetValue(sheetSetRow.SheetSetName, out setting))
                {
                    sheetSetRow.IsChecked = true;
                    // The saved anchor is passed to EnsureSheetNumberAvailable before
                    // AfterSheetNumber is assigned, and EnsureAnchorSelected runs last, after the
                    // position is set. A null saved anchor becomes an empty string.
                    sheetSetRow.EnsureSheetNumberAvailable(setting.AfterSheetNumber);
                    sheetSetRow.AfterSheetNumber = setting.AfterSheetNumber ?? string.Empty;
                    sheetSetRow.InsertPosition = setting.InsertPosition;
                    sheetSetRow.EnsureAnchorSelected();
                }
                else
                {
                    sheetSetRow.IsChecked = false;
                }
            }
        }

        /// <summary>
        /// Uses the given document when one is passed, otherwise sourceDoc, and replaces
        /// ReferenceProjects with a new collection. SelReferenceProject is not touched; CopyFrom
        /// re-selects it by FilePath afterwards.
        /// </summary>
        private void RefreshRevitLinks(Document doc = null)
        {
            Logger.LogDebug($"{nameof(DetailSettingsViewModel)}.{nameof(RefreshRevitLinks)}");
            var aDoc = sourceDoc;
            if (doc != null) aDoc = doc;
            ReferenceProjects = new ObservableCollection<GarbeRen.Revit.Models.RevitLinkModel>(ProjectTools.GetRevitLinks(aDoc, null));
        }

        /// <summary>
        /// Merges the destination document's sort or subsort values into the existing SheetSorts or
        /// SheetSubsorts in place. Values already present, compared case-sensitively, keep their
        /// order, and new ones are appended. Adding in place keeps these the same collection
        /// objects that were handed to DefaultSortSubData in the constructor. Example: existing A,
        /// B and destination B, C give A, B, C.
        /// </summary>
        private void RefreshSheetSortsSubsorts(SortType type)
        {
            Logger.LogDebug($"{nameof(DetailSettingsViewModel)}.{nameof(RefreshSheetSortsSubsorts)}");
            var sortsList = new ObservableCollection<string>(ProjectTools.GetSortsBySortType(destinationDoc, type));
            ObservableCollection<string> availList = new ObservableCollection<string>();

            if (type == SortType.SheetSort) availList = SheetSorts; else availList = SheetSubsorts;
            foreach (var aSortString in sortsList)
            {
                if (!availList.Contains(aSortString)) availList.Add(aSortString);
            }
        }

        /// <summary>
        /// Replaces TemplateSheets with the title blocks of destinationDoc; SelTemplateSheet is
        /// left as it was.
        /// </summary>
        private void RefreshTitleBlock()
        {
            Logger.LogDebug($"{nameof(DetailSettingsViewModel)}.{nameof(RefreshTitleBlock)}");
            TemplateSheets = new ObservableCollection<FamilySymbol>(ProjectTools.GetTitleBlocks(destinationDoc));
        }

        /// <summary>
        /// Replaces TemplateViewTitles with the view title types of destinationDoc;
        /// SelTemplateViewTitle is left as it was.
        /// </summary>
        private void RefreshViewTitles()
        {
            Logger.LogDebug($"{nameof(DetailSettingsViewModel)}.{nameof(RefreshViewTitles)}");
            TemplateViewTitles = new ObservableCollection<ElementType>(ProjectTools.GetViewTitles(destinationDoc));
        }

        /// <summary>
        /// Fails with a message when no reference project is chosen or when its link status is
        /// anything other than Loaded. On success it clears ErrorMessage only if it holds one of
        /// these two messages, so a message from another check is kept.
        /// </summary>
        public bool IsSelReferenceProjectGood()
        {
            //R4 Reload ReferenceProject Folder Fail to Select
            var errmsg = "Please select detail reference project.";
            var errmsg2 = "Please reload detail reference project.";

            Logger.LogDebug($"{nameof(DetailSettingsViewModel)}.{nameof(IsSelReferenceProjectGood)}");

            if (SelReferenceProject == null)
            {
                ErrorMessage = errmsg;
                return false;
            }
            else if (SelReferenceProject.Status != LinkedFileStatus.Loaded)
            {
                //reload fails, revitlink Status is notLoaded
                ErrorMessage = errmsg2;
                return false;
            }
            if (ErrorMessage == errmsg || ErrorMessage == errmsg2) ErrorMessage = "";
            return true;
        }

        /// <summary>
        /// Checks the fields in a fixed order and stops at the first failure, writing that check's
        /// message to ErrorMessage; the order decides which single message is shown. On success
        /// ErrorMessage is cleared. X and Y may be 0, area width and height must be at least 1, the
        /// title values must not be negative, and the default sheet name must be set.
        /// </summary>
        private bool IsSettingsGood()
        {
            Logger.LogDebug($"{nameof(DetailSettingsViewModel)}.{nameof(IsSettingsGood)}");

            if (!IsSelReferenceProjectGood()) return false;

            if (SelTemplateSheet == null)
            {
                ErrorMessage = "Please select detail template sheet.";
                return false;
            }
            else if (SelTemplateViewTitle == null)
            {
                ErrorMessage = "Please select detail template view title.";
                return false;
            }
            else if (X == null || Y == null)
            {
                ErrorMessage = "Please specify insertion point.";
                return false;
            }
            else if (string.IsNullOrEmpty(Convert.ToString(X.UserInputTypeDouble)) || !Information.IsNumeric(X.UserInputTypeDouble) || (Information.IsNumeric(X.UserInputTypeDouble) && Convert.ToDouble(Conversion.Val(X.UserInputTypeDouble)) < 0))
            {
                ErrorMessage = "Invalid X-Coordinate.";
                return false;
            }
            else if (string.IsNullOrEmpty(Convert.ToString(Y.UserInputTypeDouble)) || !Information.IsNumeric(Y.UserInputTypeDouble) || (Information.IsNumeric(Y.UserInputTypeDouble) && Convert.ToDouble(Conversion.Val(Y.UserInputTypeDouble)) < 0))
            {
                ErrorMessage = "Invalid Y-Coordinate.";
                return false;
            }
            else if (string.IsNullOrEmpty(NoOfRows) || !Information.IsNumeric(NoOfRows) || (Information.IsNumeric(NoOfRows) && Convert.ToInt32(Conversion.Val(NoOfRows)) < 1) || (Information.IsNumeric(NoOfRows) && ((Convert.ToDouble(Conversion.Val(NoOfRows)) % 1) != 0)))
            {
                // Rows must be a whole number of at least 1. Example: 2.5 passes IsNumeric, Val
                // gives 2.5 and Convert.ToInt32 rounds it to 2, so the less-than-1 test passes,
                // but 2.5 % 1 is 0.5 and the value is rejected. 0.6 rounds to 1 and is likewise
                // caught by the remainder test, while 3 passes both tests.
                ErrorMessage = "Invalid number of rows.";
                return false;
            }
            else if (string.IsNullOrEmpty(NoOfColumns) || !Information.IsNumeric(NoOfColumns) || (Information.IsNumeric(NoOfColumns) && Convert.ToInt32(Conversion.Val(NoOfColumns)) < 1) || (Information.IsNumeric(NoOfColumns) && ((Convert.ToDouble(Conversion.Val(NoOfColumns)) % 1) != 0)))
            {
                // Columns follow the same whole-number rule as rows.
                ErrorMessage = "Invalid number of columns.";
                return false;
            }
            else if (AreaWidth == null || !Information.IsNumeric(AreaWidth.UserInputTypeDouble) || (Information.IsNumeric(AreaWidth.UserInputTypeDouble) && Convert.ToDouble(Conversion.Val(AreaWidth.UserInputTypeDouble)) < 1))
            {
                // Area sizes are tested on the value held in the unit view model, so 0.5 fails
                // here while an insertion point of 0 was accepted above.
                ErrorMessage = "Invalid detail area width.";
                return false;
            }
            else if (AreaHeight == null || !Information.IsNumeric(AreaHeight.UserInputTypeDouble) || (Information.IsNumeric(AreaHeight.UserInputTypeDouble) && Convert.ToDouble(Conversion.Val(AreaHeight.UserInputTypeDouble)) < 1))
            {
                ErrorMessage = "Invalid detail area height.";
                return false;
            }
            else if (Information.IsNumeric(TitleVerticalSpace.UserInputTypeDouble) == false || (Information.IsNumeric(TitleVerticalSpace.UserInputTypeDouble) && Convert.ToDouble(Conversion.Val(TitleVerticalSpace.UserInputTypeDouble)) < 0))
            {
                // Title space and title offset may be 0 but not negative.
                ErrorMessage = "Invalid title space.";
                return false;
            }
            else if (Information.IsNumeric(TitleHorizontalOffset.UserInputTypeDouble) == false || (Information.IsNumeric(TitleHorizontalOffset.UserInputTypeDouble) && Convert.ToDouble(Conversion.Val(TitleHorizontalOffset.UserInputTypeDouble)) < 0))
            {
                ErrorMessage = "Invalid title offset.";
                return false;
            }
            else if (string.IsNullOrEmpty(DefaultSortSubData.SheetName))
            {
                // DefaultSortSubData is read without a null check; both constructors create it
                // before any validation can run.
                ErrorMessage = "Please specify default sheet name.";
                return false;
            }
            else
            {
                ErrorMessage = "";
                return true;
            }
        }

        /// <summary>
        /// Runs the same numeric and default-sheet-name checks as IsSettingsGood, in the same
        /// order. It skips the reference project, template sheet and view title checks, leaves
        /// ErrorMessage untouched, and only reports whether the values are usable.
        /// </summary>
        public bool IsSettingsGoodForPurging()
        {
            Logger.LogDebug($"{nameof(DetailSettingsViewModel)}.{nameof(IsSettingsGoodForPurging)}");
            bool returnValue = true;

            if (X == null || Y == null)
            {
                return false;
            }
            else if (string.IsNullOrEmpty(Convert.ToString(X.UserInputTypeDouble)) || !Information.IsNumeric(X.UserInputTypeDouble) || (Information.IsNumeric(X.UserInputTypeDouble) && Convert.ToDouble(Conversion.Val(X.UserInputTypeDouble)) < 0))
            {
                return false;
            }
            else if (string.IsNullOrEmpty(Convert.ToString(Y.UserInputTypeDouble)) || !Information.IsNumeric(Y.UserInputTypeDouble) || (Information.IsNumeric(Y.UserInputTypeDouble) && Convert.ToDouble(Conversion.Val(Y.UserInputTypeDouble)) < 0))
            {
                return false;
            }
            else if (string.IsNullOrEmpty(NoOfRows) || !Information.IsNumeric(NoOfRows) || (Information.IsNumeric(NoOfRows) && Convert.ToInt32(Conversion.Val(NoOfRows)) < 1) || (Information.IsNumeric(NoOfRows) && ((Convert.ToDouble(Conversion.Val(NoOfRows)) % 1) != 0)))
            {
                return false;
            }
            else if (string.IsNullOrEmpty(NoOfColumns) || !Information.IsNumeric(NoOfColumns) || (Information.IsNumeric(NoOfColumns) && Convert.ToInt32(Conversion.Val(NoOfColumns)) < 1) || (Information.IsNumeric(NoOfColumns) && ((Convert.ToDouble(Conversion.Val(NoOfColumns)) % 1) != 0)))
            {
                return false;
            }
            else if (string.IsNullOrEmpty(Convert.ToString(AreaWidth.UserInputTypeDouble)) || !Information.IsNumeric(AreaWidth.UserInputTypeDouble) || (Information.IsNumeric(AreaWidth.UserInputTypeDouble) && Convert.ToDouble(Conversion.Val(AreaWidth.UserInputTypeDouble)) < 1))
            {
                return false;
            }
            else if (string.IsNullOrEmpty(Convert.ToString(AreaHeight.UserInputTypeDouble)) || !Information.IsNumeric(AreaHeight.UserInputTypeDouble) || (Information.IsNumeric(AreaHeight.UserInputTypeDouble) && Convert.ToDouble(Conversion.Val(AreaHeight.UserInputTypeDouble)) < 1))
            {
                return false;
            }
            else if (Information.IsNumeric(TitleVerticalSpace.UserInputTypeDouble) == false || (Information.IsNumeric(TitleVerticalSpace.UserInputTypeDouble) && Convert.ToDouble(Conversion.Val(TitleVerticalSpace.UserInputTypeDouble)) < 0))
            {
                return false;
            }
            else if (Information.IsNumeric(TitleHorizontalOffset.UserInputTypeDouble) == false || (Information.IsNumeric(TitleHorizontalOffset.UserInputTypeDouble) && Convert.ToDouble(Conversion.Val(TitleHorizontalOffset.UserInputTypeDouble)) < 0))
            {
                return false;
            }
            else if (string.IsNullOrEmpty(DefaultSortSubData.SheetName))
            {
                return false;
            }
            else
            {
                return returnValue;
            }
        }

        /// <summary>
        /// Writes the dialog state into an existing model. Reference project, template sheet and
        /// view title are copied only when selected, so otherwise the model keeps its old values.
        /// Lengths are taken from the unit view models through Conversion.Val with no unit
        /// conversion here, and counts become integers the same way, so a NoOfRows of 4 becomes 4.
        /// </summary>
        public void CopyTo(DetailSettingsModel model)
        {
            Logger.LogDebug($"{nameof(DetailSettingsViewModel)}.{nameof(CopyTo)}");

            if (this.SelReferenceProject != null) model.ReferenceProject = this.SelReferenceProject.FilePath;
            if (this.SelTemplateSheet != null) model.TemplateSheetUniqueId = this.SelTemplateSheet.UniqueId;
            if (this.SelTemplateViewTitle != null) model.TemplateViewTitleUniqueId = this.SelTemplateViewTitle.UniqueId;
            model.UseTemplateSheetParameters = this.UseTemplateSheetParameters;
            model.ReplaceAllExistingDetails = this.ReplaceAllExistingDetails;
            model.RemoveAllUnassignedDetailsDetailBubbles = this.RemoveAllUnassignedDetailsDetailBubbles;
            model.X = Convert.ToDouble(Conversion.Val(this.X.UserInputTypeDouble));
            model.Y = Convert.ToDouble(Conversion.Val(this.Y.UserInputTypeDouble));
            model.NoOfRows = Convert.ToInt32(Conversion.Val(this.NoOfRows));
            model.NoOfColumns = Convert.ToInt32(Conversion.Val(this.NoOfColumns));
            model.AreaWidth = Convert.ToDouble(Conversion.Val(this.AreaWidth.UserInputTypeDouble));
            model.AreaHeight = Convert.ToDouble(Conversion.Val(this.AreaHeight.UserInputTypeDouble));
            model.GroupDetailsBySort = this.GroupDetailsBySort;
            if (this.TitleVerticalSpace != null) model.TitleVerticalOffset = this.TitleVerticalSpace.UserInputTypeDouble;
            if (this.TitleHorizontalOffset != null) model.TitleHorizontalOffset = this.TitleHorizontalOffset.UserInputTypeDouble;
            if (this.DefaultSortSubData != null)
            {
                model.SheetSort = this.DefaultSortSubData.Sort;
                model.SheetSubsort = this.DefaultSortSubData.SubSort;
                model.SheetName = this.DefaultSortSubData.SheetName;
                model.SheetNumber = this.DefaultSortSubData.InitialSheetNumber;
            }
            // Rows are appended to the model's own list as the same objects. Entries already in
            // that list stay, and later edits to a row in this dialog also show in the model.
            if (this.SortSubSortRows.Count > 0)
            {
                foreach (var subdata in this.SortSubSortRows)
                {
                    model.SortSubSortRows.Add(subdata);
                }
            }
            // A new list is made so the model does not share the observable collection, but the
            // file objects inside are the same ones.
            model.TemplateSheetDetailsFiles = new List<TemplateSheetDetailsFile>(this.TemplateSheetDetailsFiles);
            // SelDestinationProject is read without a null check. CopyFrom sets one through
            // SetSelDestinationProject, which falls back to the active-document entry.
            model.DestinationProjectGUID = this.SelDestinationProject.GUID;

            // Only checked rows that have a name are saved. The anchor sheet number is kept only
            // for the AfterSheet position and is saved as an empty string for any other position.
            var aSheetSets = new List<PDFOutputSheetSetSetting>();
            foreach (var row in AvailablePDFOutputSheetSets)
            {
                if (!row.IsChecked || string.IsNullOrEmpty(row.SheetSetName)) continue;
                aSheetSets.Add(new PDFOutputSheetSetSetting()
                {
                    SheetSetName = row.SheetSetName,
                    InsertPosition = row.InsertPosition,
                    AfterSheetNumber = row.InsertPosition == DetailSheetInsertPosition.AfterSheet ? (row.AfterSheetNumber ?? string.Empty) : string.Empty
                });
            }
            model.PDFOutputSheetSets = aSheetSets;
        }

        /// <summary>
        /// Fills the dialog from a saved model, and the order matters. Links and project files are
        /// loaded first so the saved reference and destination can be matched. Selecting the
        /// destination opens it and loads the lists that the template sheet and view title are then
        /// matched against. The unit fields are created only after UseTemplateSheetParameters is
        /// set, so the saved values override anything its callback wrote.
        /// </summary>
        public void CopyFrom(DetailSettingsModel model, Document sourceDocForRevitLink = null, bool getTemplateSheetDetailsFiles = false)
        {
            Logger.LogDebug($"{nameof(DetailSettingsViewModel)}.{nameof(CopyFrom)}");
            // If false, will set value after ref link is reloaded. Otherwise the ref link will still be loading when TemplateSheetDetailsFile parameter setter sets the parameter values
            if (getTemplateSheetDetailsFiles == false) ignoreRefreshTemplateSheetDetailsFiles = true;

            // The reference project is matched by exact FilePath. With no match,
            // SelReferenceProject keeps its previous value, which is null on a fresh instance.
            RefreshRevitLinks(sourceDocForRevitLink);
            foreach (var l in ReferenceProjects)
            {
                if (l.FilePath == model.ReferenceProject)
                {
                    SelReferenceProject = l;
                    break;
                }
            }
            RefreshRevitProjectFiles();
            // This triggers OnSelDestinationProjectChanged, which opens the destination and
            // rebuilds its lists; that callback also loads template sheet detail files from the
            // settings file.
            SetSelDestinationProject(model);
            // Rebuilds the title block list from the now open destination, then selects the saved
            // block by UniqueId. The selection runs OnSelTemplateSheetChanged while
            // UseTemplateSheetParameters still holds its earlier value.
            RefreshTitleBlock();
            foreach (var t in TemplateSheets)
            {
                if (t.UniqueId == model.TemplateSheetUniqueId)
                {
                    SelTemplateSheet = t;
                    break;
                }
            }

            RefreshViewTitles();
            foreach (var v in TemplateViewTitles)
            {
                if (v.UniqueId == model.TemplateViewTitleUniqueId)
                {
                    SelTemplateViewTitle = v; //v is a ViewText
                    break;
                }
            }
            // An inactive title block type is activated and the source document regenerated; Revit
            // requires a family type to be active before instances are created from it.
            if (SelTemplateSheet != null && !SelTemplateSheet.IsActive)
            {
                SelTemplateSheet.Activate();
                sourceDoc.Regenerate();
            }
            // If this differs from the current flag, its callback fills the placement fields from
            // the sheet or from the settings file. The lines below then replace those fields with
            // new unit view models built from the model.
            UseTemplateSheetParameters = model.UseTemplateSheetParameters;
            ReplaceAllExistingDetails = model.ReplaceAllExistingDetails;
            RemoveAllUnassignedDetailsDetailBubbles = model.RemoveAllUnassignedDetailsDetailBubbles;
            // Saved lengths are in inches and are converted to the source document's display units
            // for editing.
            X = new UnitViewModel(sourceDoc, null) { UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(model.X, sourceDoc.DisplayUnitSystem, UnitTypeId.Millimeters) };
            Y = new UnitViewModel(sourceDoc, null) { UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(model.Y, sourceDoc.DisplayUnitSystem, UnitTypeId.Millimeters) };
            NoOfRows = model.NoOfRows.ToString();
            NoOfColumns = model.NoOfColumns.ToString();
            AreaWidth = new UnitViewModel(sourceDoc, null) { UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(model.AreaWidth, sourceDoc.DisplayUnitSystem, UnitTypeId.Millimeters) };
            AreaHeight = new UnitViewModel(sourceDoc, null) { UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(model.AreaHeight, sourceDoc.DisplayUnitSystem, UnitTypeId.Millimeters) };
            GroupDetailsBySort = model.GroupDetailsBySort;
            TitleVerticalSpace = new UnitViewModel(sourceDoc, null) { UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(model.TitleVerticalOffset, sourceDoc.DisplayUnitSystem, UnitTypeId.Millimeters) };
            TitleHorizontalOffset = new UnitViewModel(sourceDoc, null) { UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(model.TitleHorizontalOffset, sourceDoc.DisplayUnitSystem, UnitTypeId.Millimeters) };
            // The new unit view models carry no hint text, so the hints are set again.
            SetTitleHints(sourceDoc);
            // The default sort data is updated member by member rather than replaced, so the
            // object created in the constructor is kept.
            if (this.DefaultSortSubData != null)
            {
                this.DefaultSortSubData.Sort = model.SheetSort;
                this.DefaultSortSubData.SubSort = model.SheetSubsort;
                this.DefaultSortSubData.SheetName = model.SheetName;
                this.DefaultSortSubData.InitialSheetNumber = model.SheetNumber;
            }
            // Saved rows are appended to whatever SortSubSortRows already holds, which is empty on
            // a freshly constructed instance.
            if (model.SortSubSortRows.Count > 0)
            {
                foreach (var sortsub in model.SortSubSortRows)
                {
                    SortSubSortRows.Add(sortsub);
                }
            }

            // Rebuilt here too, so the rows and their marks reflect the model passed in, even when
            // setting the destination ran no callback. This time the selection comes from this
            // model rather than from the settings file.
            RefreshAvailablePDFOutputSheetSets();
            ApplyPDFOutputSheetSetSelection(model);

            // With the flag set, the detail files come from the model and are re-synced to the
            // selected sheet here, after all other fields are in place.
            if (getTemplateSheetDetailsFiles == true) RefreshTemplateSheetDetailsFiles(model.TemplateSheetDetailsFiles);
        }

        /// <summary>
        /// Picks the project file whose GUID equals the saved one. If nothing is selected after
        /// that, the active-document entry is chosen; First() needs that entry to be present, and
        /// RefreshRevitProjectFiles appends it.
        /// </summary>
        private void SetSelDestinationProject(DetailSettingsModel model)
        {
            Logger.LogDebug($"{nameof(DetailSettingsViewModel)}.{nameof(SetSelDestinationProject)}");
            foreach (var f in ProjectFiles)
            {
                if (f.GUID == model.DestinationProjectGUID)
                {
                    SelDestinationProject = f;
                    break;
                }
            }

            //Set "Active Document" as Default
            if (SelDestinationProject == null)
            {
                SelDestinationProject = ProjectFiles.Where(f => f.FileName == ActiveDocumentFileName).First();
            }
        }

        /// <summary>
        /// Keeps TemplateSheetDetailsFiles in step with the destination and the selected title
        /// block. When a list is given, it replaces the collection and drops files whose template
        /// sheet name stays empty. Then, if a sheet is selected and has default parameters, it
        /// makes sure a file exists for that sheet, merges the sheet's parameters into every file,
        /// and selects the sheet's file.
        /// </summary>
        private void RefreshTemplateSheetDetailsFiles(List<TemplateSheetDetailsFile> _templateSheetDetailsFiles = null)
        {
            Logger.LogDebug($"{nameof(DetailSettingsViewModel)}.{nameof(RefreshTemplateSheetDetailsFiles)}");
            // Without a list, this only creates an empty collection when none exists and keeps the
            // current files.
            if (TemplateSheetDetailsFiles == null) TemplateSheetDetailsFiles = new ObservableCollection<TemplateSheetDetailsFile>();
            var filesToRemove = new List<TemplateSheetDetailsFile>();
            if (_templateSheetDetailsFiles != null)
            {
                TemplateSheetDetailsFiles = new ObservableCollection<TemplateSheetDetailsFile>(_templateSheetDetailsFiles);
                foreach (var file in TemplateSheetDetailsFiles)
                {
                    // SetTemplateSheetName is given the destination document; a file whose
                    // TemplateSheetName is still empty afterwards is marked for removal.
                    file.SetTemplateSheetName(destinationDoc);
                    if (string.IsNullOrEmpty(file.TemplateSheetName)) filesToRemove.Add(file);
                }
            }
            // Removal happens after the loop because changing a collection while enumerating it
            // with foreach throws.
            foreach (var fileToRemove in filesToRemove)
            {
                TemplateSheetDetailsFiles.Remove(fileToRemove);
            }

            // With no selected sheet the method stops here and leaves SelTemplateSheetDetailsFile
            // unchanged.
            if (SelTemplateSheet == null) return;

            // availableFile is a deferred query; it is evaluated by Any() before the new file is
            // added.
            var availableFile = TemplateSheetDetailsFiles.Where(tsdf => SelTemplateSheet.UniqueId == tsdf.TemplateSheetUniqueId);
            var params_ = ProjectTools.GetSheetDefaultParameters(destinationDoc, SelTemplateSheet.Id); //Dictionary(of <Parameter, ParameterValue)

            // A sheet without default parameters adds no file and leaves the selection as it was.
            if (!params_.Any()) return;

            //Create a new .lspecdet template sheet file with current selected template sheet Unique Id
            if (!availableFile.Any())
            {
                var newFile = new TemplateSheetDetailsFile(destinationDoc, SelTemplateSheet.UniqueId);
                OrganizeParametersIntoTemplateSheetCategories(params_, newFile);
                TemplateSheetDetailsFiles.Add(newFile);
            }

            //Sync .lspecdet template sheet files' categories and entries with selected template sheet's parameters (does not apply to filled parameters)
            foreach (var file in TemplateSheetDetailsFiles)
            {
                // Every file, not only the selected sheet's file, receives the selected sheet's
                // parameters; entries already present keep their values.
                OrganizeParametersIntoTemplateSheetCategories(params_, file);
            }
            // Selects the first file matching the sheet's UniqueId, which exists at this point
            // because one was added above when it was missing.
            SelTemplateSheetDetailsFile = TemplateSheetDetailsFiles?.Where(tsdf => tsdf.TemplateSheetUniqueId == SelTemplateSheet.UniqueId).FirstOrDefault();
        }

        /// <summary>
        /// Merges parameters into a file. Each parameter's group label names a category, which is
        /// found case-insensitively or created. A parameter becomes an entry with its current value
        /// only if that category has no entry of the same name yet. Example: two parameters of one
        /// group with no existing category create one category with two entries, and running again
        /// adds nothing.
        /// </summary>
        private void OrganizeParametersIntoTemplateSheetCategories(Dictionary<Parameter, string> dictParams, TemplateSheetDetailsFile file)
        {
            Logger.LogDebug($"{nameof(DetailSettingsViewModel)}.{nameof(OrganizeParametersIntoTemplateSheetCategories)}");

            foreach (var paramAndval in dictParams) //paramAndVal is KeyValuePair(Of Parameter, String)
            {
                //get category
                var paramCategory = LabelUtils.GetLabelForGroup(paramAndval.Key.Definition.GetGroupTypeId());
                TemplateSheetDetailsCategory tsdcTmp = null;

                // The category is created before the exclusion check, so a group whose only
                // parameters are excluded still gets an empty category.
                var availableCategory = EnumerableExtensions.ToList(file.TemplateSheetDetails.Where(tsdc => tsdc.Name.ToLower() == paramCategory.ToLower()));
                if (availableCategory.Count < 1)
                {
                    tsdcTmp = new TemplateSheetDetailsCategory(paramCategory);
                    file.TemplateSheetDetails.Add(tsdcTmp);
                }
                else
                {
                    tsdcTmp = availableCategory[0];
                }

                //get entry
                var entryName = paramAndval.Key.Definition.Name;
                var entryValue = paramAndval.Value;
                if (!isParameterUseable(entryName)) continue;

                // Entry names are compared case-insensitively, and an existing entry is never
                // overwritten, so values already filled in survive a re-sync.
                var availableEntry = EnumerableExtensions.ToList(tsdcTmp.Entries.Where(tsde => tsde.Name.ToLower() == entryName.ToLower()));
                if (availableEntry.Count < 1)
                {
                    var tsdeTmp = new TemplateSheetDetailsEntry(entryName, entryValue);
                    tsdcTmp.Entries.Add(tsdeTmp);
                }
            }
        }

        /// <summary>
        /// Sheet name, number, sort and subsort parameters are never added as entries; the name
        /// match is exact and case-sensitive.
        /// </summary>
        private bool isParameterUseable(string entryName)
        {
            Logger.LogDebug($"{nameof(DetailSettingsViewModel)}.{nameof(isParameterUseable)}");
            var entryBlackList = new[] {"Sheet Name",
                "Sheet Number",
                "Sheet Sort",
                "Sheet Subsort"};
            if (entryBlackList.Contains(entryName)) return false;

            return true;
        }

        /// <summary>
        /// Rebuilds ProjectFiles from the settings file and appends the active-document entry last.
        /// That entry has only FileName set, so SetSelDestinationProject finds it by the marker
        /// name.
        /// </summary>
        private void RefreshRevitProjectFiles()
        {
            Logger.LogDebug($"{nameof(DetailSettingsViewModel)}.{nameof(RefreshRevitProjectFiles)}");
            ProjectFiles = new ObservableCollection<RevitProjectFile>(GarbeRenXml.GetRevitProjectFiles(lspecFile));

            var file = new RevitProjectFile { FileName = ActiveDocumentFileName };
            ProjectFiles.Add(file);
        }

        /// <summary>
        /// Sets help text on the six unit view models according to the source document's unit
        /// system. All six must already exist, and any that are replaced need this call again.
        /// </summary>
        private void SetTitleHints(Document sourceDoc)
        {
            if (sourceDoc.DisplayUnitSystem == DisplayUnit.METRIC)
            {
                TitleVerticalSpace.Hint = "Enter a value in positive integer millimeters for the title height. If left blank, the height of the selected viewport title will be considered.";
                TitleHorizontalOffset.Hint = "Enter a value in positive integer millimeters to shift the title rightward. If left blank, the title will be aligned with the left side of the viewport area.";
                X.Hint = "Enter a value in positive integer millimeters.";
                Y.Hint = "Enter a value in positive integer millimeters.";
                AreaWidth.Hint = "This will be a measurement value that is the length of the area on the sheet where details can be placed. Enter a value in positive integer millimeters.";
                AreaHeight.Hint = "This will be a measurement value that is the height of the area on the sheet where details can be placed. Enter a value in positive integer millimeters.";
            }
            else
            {
                TitleVerticalSpace.Hint = "Enter a positive value in inches for the title height. If left blank, the height of the selected viewport title will be considered.";
                TitleHorizontalOffset.Hint = "Enter a positive value in inches to shift the title rightward. If left blank, the title will be aligned with the left side of the viewport area.";
                X.Hint = "Enter value in inches.";
                Y.Hint = "Enter value in inches.";
                AreaWidth.Hint = "This will be a measurement value that is the length of the area on the sheet where details can be placed. Enter value in inches.";
                AreaHeight.Hint = "This will be a measurement value that is the height of the area on the sheet where details can be placed. Enter value in inches.";
            }
        }

        /// <summary>
        /// Constructor for the dialog. It reads the settings-file path and application from
        /// sourceDoc, creates empty unit fields with hints, and loads links and project files.
        /// Title blocks and view titles are requested while destinationDoc is still null. The sort
        /// lists are seeded from the source document, and destination values are merged in later
        /// when a destination is selected.
        /// </summary>
        public DetailSettingsViewModel(Document sourceDoc, DetailSettings ui)
        {
            this.sourceDoc = sourceDoc; //implicit automatic referenceProj
            this.ui = ui;
            var uiDoc = new UIDocument(this.sourceDoc);
            uiApp = uiDoc.Application;
            lspecFile = GarbeRenDefaults.GetGarbeRenXML(this.sourceDoc);

            TitleHorizontalOffset = new UnitViewModel(sourceDoc, null);
            TitleVerticalSpace = new UnitViewModel(sourceDoc, null);
            X = new UnitViewModel(sourceDoc, null); Y = new UnitViewModel(sourceDoc, null);
            AreaWidth = new UnitViewModel(sourceDoc, null); AreaHeight = new UnitViewModel(sourceDoc, null);
            SetTitleHints(sourceDoc);
            ErrorMessage = "";
            RefreshRevitLinks(); //implicit: refreshes with sourceDoc
            RefreshRevitProjectFiles();
            RefreshTitleBlock();
            RefreshViewTitles();
            SheetSorts = new ObservableCollection<string>(ProjectTools.GetSortsBySortType(this.sourceDoc, SortType.SheetSort));
            SheetSubsorts = new ObservableCollection<string>(ProjectTools.GetSortsBySortType(this.sourceDoc, SortType.SheetSubsort));
            // The default sort data is built around the same sort collections that
            // RefreshSheetSortsSubsorts later extends in place.
            DefaultSortSubData = new GarbeRen.Revit.Models.SortSubSortRowDataModel(SheetSorts, SheetSubsorts);
            SortSubSortRows = new ObservableCollection<GarbeRen.Revit.Models.SortSubSortRowDataModel>();
            AvailablePDFOutputSheetSets = new ObservableCollection<GarbeRen.Revit.Models.PDFOutputSheetSetRow>();
            // The family name here matches the one loaded by LoadDetailBubbleFamilyCommand.
            IsDetailBubbleFamilyLoaded = ProjectTools.IsFamilyLoaded(sourceDoc, "DetailBubble(GarbeRen)");
            // On a fresh instance no template sheet is selected, so this only creates the empty
            // TemplateSheetDetailsFiles collection.
            RefreshTemplateSheetDetailsFiles();
        }

        /// <summary>
        /// Constructor without a window. It sets up the same links, title blocks, view titles and
        /// unit fields, but sets no hints, leaves the sort lists empty, and neither checks the
        /// detail bubble family nor creates TemplateSheetDetailsFiles.
        /// </summary>
        public DetailSettingsViewModel(Document sourceDoc)
        {
            //Register view model
            this.sourceDoc = sourceDoc; //implicit automatic referenceProj
            var uiDoc = new UIDocument(this.sourceDoc);
            uiApp = uiDoc.Application;
            lspecFile = GarbeRenDefaults.GetGarbeRenXML(this.sourceDoc);

            TitleHorizontalOffset = new UnitViewModel(sourceDoc, null);
            TitleVerticalSpace = new UnitViewModel(sourceDoc, null);
            X = new UnitViewModel(sourceDoc, null); Y = new UnitViewModel(sourceDoc, null);
            AreaWidth = new UnitViewModel(sourceDoc, null); AreaHeight = new UnitViewModel(sourceDoc, null);
            ErrorMessage = "";
            RefreshRevitLinks(); //implicit: refreshes with sourceDoc
            RefreshRevitProjectFiles();
            RefreshTitleBlock();
            RefreshViewTitles();
            // ProjectFiles, filled just above by RefreshRevitProjectFiles, is replaced here by an
            // empty collection, so this instance starts with no project files, the active-document
            // entry included.
            ProjectFiles = new ObservableCollection<RevitProjectFile>();
            SheetSorts = new ObservableCollection<string>();
            SheetSubsorts = new ObservableCollection<string>();
            DefaultSortSubData = new GarbeRen.Revit.Models.SortSubSortRowDataModel(SheetSorts, SheetSubsorts);
            SortSubSortRows = new ObservableCollection<GarbeRen.Revit.Models.SortSubSortRowDataModel>();
            AvailablePDFOutputSheetSets = new ObservableCollection<GarbeRen.Revit.Models.PDFOutputSheetSetRow>();
        }
    }
}
