/*
 * Holds the state of the detail settings dialog as WPF dependency properties, loads it from a
 * DetailSettingsModel, checks it and writes it back. The constructors fill the lists from the
 * source document. CopyFrom applies a saved model in a fixed order: it picks the reference project
 * and destination project, and setting the destination project fires a callback that opens the
 * destination document and reloads title blocks, view titles, sorts and PDF sheet sets from it.
 * Only after that are the template sheet, numeric fields and sheet-set choices applied. The
 * destinationDoc field is shared state that the callbacks and refresh methods read, and the view
 * model closes it before opening the next one. The OK command is enabled only while IsSettingsGood
 * passes, and CopyTo turns the text and unit fields back into model values.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows.Input;
using Autodesk.Revit.Exceptions;
using System.Linq;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Views;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Common;
using System.Windows;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit.ViewModels
{
/// <summary>
/// Derives from DependencyObject so each setting can be a registered dependency property with WPF
/// change notification. Three of them register change callbacks that keep dependent fields and
/// lists in step.
/// </summary>
public class DetailSettingsViewModel : DependencyObject
{
    /// <summary>
    /// Path of the garberen settings XML, taken from GarbeRenDefaults.GetGarbeRenXML in both
    /// constructors. GetDetailSettings, GetRevitProjectFiles and OpenDestinationProject all read
    /// from it.
    /// </summary>
    public string lspecFile;

    /// <summary>
    /// The document the dialog was opened from. Its DisplayUnitSystem decides the unit conversions
    /// and input hints. It also supplies the Revit links and receives the detail bubble family.
    /// </summary>
    private Document sourceDoc;

    /// <summary>
    /// The project that details are to be published to.
    /// </summary>
    private Document destinationDoc;

    /// <summary>
    /// Taken from a UIDocument built on the source document; OpenDestinationProject needs it to
    /// open other project files.
    /// </summary>
    private UIApplication uiApp;

    /// <summary>
    /// The dialog window that the OK and Cancel commands close; it is only assigned by the
    /// constructor that takes a window.
    /// </summary>
    private DetailSettings ui;
    /// <summary>
    /// Set to true by CopyFrom when the caller does not want details files loaded, so that picking
    /// the saved template sheet does not rebuild them. No code shown sets it back to false, so
    /// later template sheet changes on the same instance skip the refresh too.
    /// </summary>
    private bool ignoreRefreshTemplateSheetDetailsFiles = false;
    /// <summary>
    /// Sentinel file name for the pseudo-entry that RefreshRevitProjectFiles appends and that
    /// SetSelDestinationProject falls back to; both must use this same string.
    /// </summary>
    private const string ActiveDocumentFileName = "@Active Document@";

    /// <summary>
    /// Read-only access to the source document passed to the constructor.
    /// </summary>
    public Document SourceDocument
    {
        get
        {
            return sourceDoc;
        }
    }

/// <summary>
/// The single message the dialog shows. Each validation method overwrites it, so only the most
/// recent failing check is visible.
/// </summary>
public static readonly DependencyProperty ErrorMessageProperty = DependencyProperty.Register("ErrorMessage", typeof(string), typeof(DetailSettingsViewModel));

/// <summary>
/// True when the detail bubble family is present in the source document. The first constructor sets
/// it from IsFamilyLoaded, and the load command sets it again from the load result.
/// </summary>
public static readonly DependencyProperty IsDetailBubbleFamilyLoadedProperty = DependencyProperty.Register("IsDetailBubbleFamilyLoaded", typeof(bool), typeof(DetailSettingsViewModel));

/// <summary>
/// This flag and the four that follow are written only by RefreshFieldNotSetError. That method
/// clears all of them first and then sets any that apply to the raw template sheet values.
/// </summary>
public static readonly DependencyProperty IsInsertionPointErrorProperty = DependencyProperty.Register("IsInsertionPointError", typeof(bool), typeof(DetailSettingsViewModel));

public static readonly DependencyProperty IsNoOfRowsErrorProperty = DependencyProperty.Register("IsNoOfRowsError", typeof(bool), typeof(DetailSettingsViewModel));

public static readonly DependencyProperty IsNoOfColumnsErrorProperty = DependencyProperty.Register("IsNoOfColumnsError", typeof(bool), typeof(DetailSettingsViewModel));

public static readonly DependencyProperty IsAreaWidthErrorProperty = DependencyProperty.Register("IsAreaWidthError", typeof(bool), typeof(DetailSettingsViewModel));

public static readonly DependencyProperty IsAreaHeightErrorProperty = DependencyProperty.Register("IsAreaHeightError", typeof(bool), typeof(DetailSettingsViewModel)); public string ErrorMessage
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

public bool IsDetailBubbleFamilyLoaded
{
    get
    {
        // The property is registered as bool without a default value, so GetValue yields false
        // until something sets it.
        return Conversions.ToBoolean(GetValue(IsDetailBubbleFamilyLoadedProperty));
    }
    set
    {
        SetValue(IsDetailBubbleFamilyLoadedProperty, value);
    }
}

public bool IsInsertionPointError
{
    get
    {
        return Conversions.ToBoolean(GetValue(IsInsertionPointErrorProperty));
    }
    set
    {
        SetValue(IsInsertionPointErrorProperty, value);
    }
}

public bool IsNoOfRowsError
{
    get
    {
        return Conversions.ToBoolean(GetValue(IsNoOfRowsErrorProperty));
    }
    set
    {
        SetValue(IsNoOfRowsErrorProperty, value);
    }
}

public bool IsNoOfColumnsError
{
    get
    {
        return Conversions.ToBoolean(GetValue(IsNoOfColumnsErrorProperty));
    }
    set
    {
        SetValue(IsNoOfColumnsErrorProperty, value);
    }
}

public bool IsAreaWidthError
{
    get
    {
        return Conversions.ToBoolean(GetValue(IsAreaWidthErrorProperty));
    }
    set
    {
        SetValue(IsAreaWidthErrorProperty, value);
    }
}

public bool IsAreaHeightError
{
    get
    {
        return Conversions.ToBoolean(GetValue(IsAreaHeightErrorProperty));
    }
    set
    {
        SetValue(IsAreaHeightErrorProperty, value);
    }
}

/// <summary>
/// Replaced wholesale by RefreshRevitLinks, so any earlier selection has to be found again in the
/// new list, as CopyFrom does by FilePath.
/// </summary>
public static readonly DependencyProperty ReferenceProjectsProperty = DependencyProperty.Register("ReferenceProjects", typeof(ObservableCollection<RevitLinkModel>), typeof(DetailSettingsViewModel)); public ObservableCollection<RevitLinkModel> ReferenceProjects
{
    get
    {
        return (ObservableCollection<RevitLinkModel>)GetValue(ReferenceProjectsProperty);
    }
    set
    {
        SetValue(ReferenceProjectsProperty, value);
    }
}

/// <summary>
/// Its change callback clears ErrorMessage. The Add and Edit sort commands need this selection to
/// be present and loaded.
/// </summary>
public static readonly DependencyProperty SelReferenceProjectProperty = DependencyProperty.Register("SelReferenceProject", typeof(RevitLinkModel), typeof(DetailSettingsViewModel), new FrameworkPropertyMetadata(OnSelReferenceProjectChanged)); public RevitLinkModel SelReferenceProject
{
    get
    {
        return (RevitLinkModel)GetValue(SelReferenceProjectProperty);
    }
    set
    {
        SetValue(SelReferenceProjectProperty, value);
    }
}

/// <summary>
/// Title block symbols read from the destination document. RefreshTitleBlock replaces the whole
/// collection each time it runs.
/// </summary>
public static readonly DependencyProperty TemplateSheetsProperty = DependencyProperty.Register("TemplateSheets", typeof(ObservableCollection<FamilySymbol>), typeof(DetailSettingsViewModel));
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
/// The change callback reloads the grid fields from the new sheet when template parameters are in
/// use, and it rebuilds the details files unless CopyFrom has suppressed that.
/// </summary>
public static readonly DependencyProperty SelTemplateSheetProperty = DependencyProperty.Register("SelTemplateSheet", typeof(FamilySymbol), typeof(DetailSettingsViewModel), new FrameworkPropertyMetadata(OnSelTemplateSheetChanged));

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

/// <summary>
/// View title types read from the destination document; RefreshViewTitles replaces the collection.
/// </summary>
public static readonly DependencyProperty TemplateViewTitlesProperty = DependencyProperty.Register("TemplateViewTitles", typeof(ObservableCollection<ElementType>), typeof(DetailSettingsViewModel));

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

public static readonly DependencyProperty SelTemplateViewTitleProperty = DependencyProperty.Register("SelTemplateViewTitle", typeof(ElementType), typeof(DetailSettingsViewModel));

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
/// Its callback switches the grid fields between the XML values and the selected template sheet's
/// parameters.
/// </summary>
public static readonly DependencyProperty UseTemplateSheetParametersProperty = DependencyProperty.Register("UseTemplateSheetParameters", typeof(bool), typeof(DetailSettingsViewModel), new FrameworkPropertyMetadata(OnUseTemplateSheetParametersChanged));

public bool UseTemplateSheetParameters
{
    get
    {
        return Conversions.ToBoolean(GetValue(UseTemplateSheetParametersProperty));
    }
    set
    {
        SetValue(UseTemplateSheetParametersProperty, value);
    }
}

/// <summary>
/// Copied to and from the model unchanged; this view model does not act on it.
/// </summary>
public static readonly DependencyProperty ReplaceAllExistingDetailsProperty = DependencyProperty.Register("ReplaceAllExistingDetails", typeof(bool), typeof(DetailSettingsViewModel));

public bool ReplaceAllExistingDetails
{
    get
    {
        return Conversions.ToBoolean(GetValue(ReplaceAllExistingDetailsProperty));
    }
    set
    {
        SetValue(ReplaceAllExistingDetailsProperty, value);
    }
}

/// <summary>
/// Copied to and from the model unchanged, like ReplaceAllExistingDetails.
/// </summary>
public static readonly DependencyProperty RemoveAllUnassignedDetailsDetailBubblesProperty = DependencyProperty.Register("RemoveAllUnassignedDetailsDetailBubbles", typeof(bool), typeof(DetailSettingsViewModel));

public bool RemoveAllUnassignedDetailsDetailBubbles
{
    get
    {
        return Conversions.ToBoolean(GetValue(RemoveAllUnassignedDetailsDetailBubblesProperty));
    }
    set
    {
        SetValue(RemoveAllUnassignedDetailsDetailBubblesProperty, value);
    }
}

/// <summary>
/// Insertion point X in the source document's display units. CopyFrom fills it from the model's
/// inch value.
/// </summary>
public static readonly DependencyProperty XProperty = DependencyProperty.Register("X", typeof(UnitViewModel), typeof(DetailSettingsViewModel)); public UnitViewModel X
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

public static readonly DependencyProperty YProperty = DependencyProperty.Register("Y", typeof(UnitViewModel), typeof(DetailSettingsViewModel)); public UnitViewModel Y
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
/// Kept as a string so the text box can hold any input. IsSettingsGood then requires a whole number
/// of at least 1, and CopyTo turns it into an integer with Conversion.Val.
/// </summary>
public static DependencyProperty NoOfRowsProperty = DependencyProperty.Register("NoOfRows", typeof(string), typeof(DetailSettingsViewModel));

public string NoOfRows
{
    get
    {
        return Conversions.ToString(GetValue(NoOfRowsProperty));
    }
    set
    {
        SetValue(NoOfRowsProperty, value);
    }
}

/// <summary>
/// Same rules as NoOfRows: a whole number of at least 1, stored as text.
/// </summary>
public static DependencyProperty NoOfColumnsProperty = DependencyProperty.Register("NoOfColumns", typeof(string), typeof(DetailSettingsViewModel));

public string NoOfColumns
{
    get
    {
        return Conversions.ToString(GetValue(NoOfColumnsProperty));
    }
    set
    {
        SetValue(NoOfColumnsProperty, value);
    }
}

/// <summary>
/// Width of the area where details are placed, in display units. Validation requires at least 1.
/// </summary>
public static readonly DependencyProperty AreaWidthProperty = DependencyProperty.Register("AreaWidth", typeof(UnitViewModel), typeof(DetailSettingsViewModel)); public UnitViewModel AreaWidth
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

public static readonly DependencyProperty AreaHeightProperty = DependencyProperty.Register("AreaHeight", typeof(UnitViewModel), typeof(DetailSettingsViewModel)); public UnitViewModel AreaHeight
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

/// <summary>
/// Seeded from the source document by the first constructor. RefreshSheetSortsSubsorts then adds to
/// this same instance, so bound controls see additions without the collection being replaced.
/// </summary>
public static readonly DependencyProperty SheetSortsProperty = DependencyProperty.Register("SheetSorts", typeof(ObservableCollection<string>), typeof(DetailSettingsViewModel));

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

/// <summary>
/// Subsort names, handled in the same way as SheetSorts.
/// </summary>
public static readonly DependencyProperty SheetSubsortsProperty = DependencyProperty.Register("SheetSubsorts", typeof(ObservableCollection<string>), typeof(DetailSettingsViewModel));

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
/// The default sort, subsort, sheet name and first sheet number. The constructors build it on the
/// SheetSorts and SheetSubsorts instances, and validation requires its SheetName.
/// </summary>
public static readonly DependencyProperty DefaultSortSubDataProperty = DependencyProperty.Register("DefaultSortSubData", typeof(SortSubSortRowDataModel), typeof(DetailSettingsViewModel));

public SortSubSortRowDataModel DefaultSortSubData
{
    get
    {
        return (SortSubSortRowDataModel)GetValue(DefaultSortSubDataProperty);
    }
    set
    {
        SetValue(DefaultSortSubDataProperty, value);
    }
}

/// <summary>
/// Copied to and from the model; nothing else in this view model reads it.
/// </summary>
public static readonly DependencyProperty GroupDetailsBySortProperty = DependencyProperty.Register("GroupDetailsBySort", typeof(bool), typeof(DetailSettingsViewModel));

public bool GroupDetailsBySort
{
    get
    {
        return Conversions.ToBoolean(GetValue(GroupDetailsBySortProperty));
    }
    set
    {
        SetValue(GroupDetailsBySortProperty, value);
    }
}

/// <summary>
/// The extra sort rows the user defines. The add command appends to it, the edit command changes
/// rows in place and the delete command removes rows.
/// </summary>
public static readonly DependencyProperty SortSubSortRowsProperty = DependencyProperty.Register("SortSubSortRows", typeof(ObservableCollection<SortSubSortRowDataModel>), typeof(DetailSettingsViewModel));
public ObservableCollection<SortSubSortRowDataModel> SortSubSortRows
{
    get
    {
        return (ObservableCollection<SortSubSortRowDataModel>)GetValue(SortSubSortRowsProperty);
    }
    set
    {
        SetValue(SortSubSortRowsProperty, value);
    }
}

/// <summary>
/// The row picked in the grid. It must be non-null before delete or edit can run, and delete resets
/// it to null.
/// </summary>
public static readonly DependencyProperty SelSortSubSortRowProperty = DependencyProperty.Register("SelSortSubSortRow", typeof(SortSubSortRowDataModel), typeof(DetailSettingsViewModel));

public SortSubSortRowDataModel SelSortSubSortRow
{
    get
    {
        return (SortSubSortRowDataModel)GetValue(SelSortSubSortRowProperty);
    }
    set
    {
        SetValue(SelSortSubSortRowProperty, value);
    }
}

/// <summary>
/// Holds at most one details file per template sheet UniqueId, after
/// RefreshTemplateSheetDetailsFiles has run. It is pruned against the destination document when
/// saved files are loaded.
/// </summary>
public static readonly DependencyProperty TemplateSheetDetailsFilesProperty = DependencyProperty.Register("TemplateSheetDetailsFiles", typeof(ObservableCollection<TemplateSheetDetailsFile>), typeof(DetailSettingsViewModel));

public ObservableCollection<TemplateSheetDetailsFile> TemplateSheetDetailsFiles
{
    get
    {
        return (ObservableCollection<TemplateSheetDetailsFile>)GetValue(TemplateSheetDetailsFilesProperty);
    }
    set
    {
        SetValue(TemplateSheetDetailsFilesProperty, value);
    }
}

/// <summary>
/// Set by RefreshTemplateSheetDetailsFiles to the file whose TemplateSheetUniqueId matches the
/// selected template sheet.
/// </summary>
public static readonly DependencyProperty SelTemplateSheetDetailsFileProperty = DependencyProperty.Register("SelTemplateSheetDetailsFile", typeof(TemplateSheetDetailsFile), typeof(DetailSettingsViewModel));

public TemplateSheetDetailsFile SelTemplateSheetDetailsFile
{
    get
    {
        return (TemplateSheetDetailsFile)GetValue(SelTemplateSheetDetailsFileProperty);
    }
    set
    {
        SetValue(SelTemplateSheetDetailsFileProperty, value);
    }
}

/// <summary>
/// The project files listed in the XML, plus the active document pseudo-entry when
/// RefreshRevitProjectFiles built the list.
/// </summary>
public static readonly DependencyProperty ProjectFilesProperty = DependencyProperty.Register("ProjectFiles", typeof(ObservableCollection<RevitProjectFile>), typeof(DetailSettingsViewModel));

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
/// Changing it closes the old destination document and opens the new one through
/// OnSelDestinationProjectChanged.
/// </summary>
public static readonly DependencyProperty SelDestinationProjectProperty = DependencyProperty.Register("SelDestinationProject", typeof(RevitProjectFile), typeof(DetailSettingsViewModel), new FrameworkPropertyMetadata(OnSelDestinationProjectChanged));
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

/// <summary>
/// Title height in display units; CopyTo stores it in the model as TitleVerticalOffset.
/// </summary>
public static readonly DependencyProperty TitleVerticalSpaceProperty = DependencyProperty.Register("TitleVerticalSpace", typeof(UnitViewModel), typeof(DetailSettingsViewModel));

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

public static readonly DependencyProperty TitleHorizontalOffsetProperty = DependencyProperty.Register("TitleHorizontalOffset", typeof(UnitViewModel), typeof(DetailSettingsViewModel));

/// <summary>
/// Rightward title shift in display units. Validation requires it to be zero or more.
/// </summary>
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

/// <summary>
/// One row per lot job sheet set in the destination document, rebuilt by
/// RefreshAvailablePDFOutputSheetSets. Checked rows are saved by CopyTo.
/// </summary>
public static readonly DependencyProperty AvailablePDFOutputSheetSetsProperty = DependencyProperty.Register("AvailablePDFOutputSheetSets", typeof(ObservableCollection<PDFOutputSheetSetRow>), typeof(DetailSettingsViewModel));

public ObservableCollection<PDFOutputSheetSetRow> AvailablePDFOutputSheetSets
{
    get
    {
        return (ObservableCollection<PDFOutputSheetSetRow>)GetValue(AvailablePDFOutputSheetSetsProperty);
    }
    set
    {
        SetValue(AvailablePDFOutputSheetSetsProperty, value);
    }
}

/// <summary>
/// WPF calls this only when the effective value actually changes, so setting the same project again
/// does not reopen the document. It runs both on user selection and from CopyFrom through
/// SetSelDestinationProject.
/// </summary>
private static void OnSelDestinationProjectChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
{
    Logger.LogDebug($"{"DetailSettingsViewModel"}.{"OnSelDestinationProjectChanged"}");
    var viewModel = (DetailSettingsViewModel)d;
    DetailSettingsModel model;
    // Closing the previously opened destination document keeps only one open at a time. The
    // returned reference is dropped even when Close throws, and a Revit InvalidOperationException
    // (for example, when the document cannot be closed this way) is swallowed without logging.
    try // Close() can throw errors
    {
        if (viewModel.destinationDoc is object)
            viewModel.destinationDoc.Close(false); // close the destination file we had opened from the previous project file selection
    }
    catch (Exception ex)
    {
        if (ex is not Autodesk.Revit.Exceptions.InvalidOperationException)
            Logger.LogWarning(ex);
    }

    // A null result leaves destinationDoc null and skips every refresh below, so the template
    // sheet, view title and sheet-set lists keep the previous project's content.
    viewModel.destinationDoc = DetailSettingTools.OpenDestinationProject(viewModel.uiApp, viewModel.lspecFile, viewModel);
    // The document is opened with the settings file path and this view model, so that the open can
    // use the current settings.
    if (viewModel.destinationDoc == null) 
    { 
        Logger.LogWarning($"{"DetailSettingsViewModel"}.{"OnSelDestinationProjectChanged"}: OpenDestinationProject returned Nothing");
        return; 
    }

    // The sort lists are merged rather than replaced (see RefreshSheetSortsSubsorts), so sorts
    // from earlier destination projects stay available.
    viewModel.RefreshTitleBlock();
    // Title blocks and view titles are replaced here, so the template sheet and view title
    // selections must be made after this callback, which is the order CopyFrom uses.
    viewModel.RefreshViewTitles();
    viewModel.RefreshSheetSortsSubsorts(SortType.SheetSort);
    viewModel.RefreshSheetSortsSubsorts(SortType.SheetSubsort);
    // The rows are rebuilt before ApplyPDFOutputSheetSetSelection below, because that method only
    // marks rows that already exist.
    viewModel.RefreshAvailablePDFOutputSheetSets();
    // The settings are reread from the garberen file so that saved sheet-set choices and detail
    // files are applied to the newly opened project.
    model = DetailSettingTools.GetDetailSettings(viewModel.lspecFile);
    viewModel.ApplyPDFOutputSheetSetSelection(model);
    // Passing the saved list replaces the current details files and drops any whose template sheet
    // has no name in the newly opened document.
    viewModel.RefreshTemplateSheetDetailsFiles(model.TemplateSheetDetailsFiles);
}

/// <summary>
/// Both branches overwrite the grid fields, so toggling the checkbox discards what the user typed
/// into them.
/// </summary>
private static void OnUseTemplateSheetParametersChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
{
    Logger.LogDebug($"{"DetailSettingsViewModel"}.{"OnUseTemplateSheetParametersChanged"}");
    var viewModel = (DetailSettingsViewModel)d;
    // The flags are cleared first. In XML mode they stay cleared; in template mode
    // GetFieldFromSelTemplateSheet sets them again from the sheet.
    viewModel.RefreshFieldNotSetError();
    // Values in the XML are stored in inches and are converted to display units of the source
    // document. For example, 2 inches shows as 50.8 on a metric document.
    if (viewModel.UseTemplateSheetParameters == false) // get fields from garberen XML
    {
        // Rereads the settings file on every switch to XML mode, so the fields show the saved
        // values rather than earlier edits.
        DetailSettingsModel model = DetailSettingTools.GetDetailSettings(viewModel.lspecFile);
        viewModel.X.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(model.X, viewModel.sourceDoc.DisplayUnitSystem, UnitTypeId.Millimeters);
        viewModel.Y.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(model.Y, viewModel.sourceDoc.DisplayUnitSystem, UnitTypeId.Millimeters);
        // Whole numbers become text, for example 3 becomes "3", to match the string-backed
        // properties.
        viewModel.NoOfColumns = model.NoOfColumns.ToString();
        viewModel.NoOfRows = model.NoOfRows.ToString();
        viewModel.AreaHeight.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(model.AreaHeight, viewModel.sourceDoc.DisplayUnitSystem, UnitTypeId.Millimeters);
        viewModel.AreaWidth.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(model.AreaWidth, viewModel.sourceDoc.DisplayUnitSystem, UnitTypeId.Millimeters);
    }
    else // get fields from template sheet
        GetFieldFromSelTemplateSheet(viewModel);
}

/// <summary>
/// The order matters: the flags are cleared, the fields are refilled from the new sheet, and only
/// then are the details files rebuilt for it.
/// </summary>
private static void OnSelTemplateSheetChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
{
    Logger.LogDebug($"{"DetailSettingsViewModel"}.{"OnSelTemplateSheetChanged"}");
    var viewModel = (DetailSettingsViewModel)d;
    viewModel.RefreshFieldNotSetError();
    GetFieldFromSelTemplateSheet(viewModel);
    if (!viewModel.ignoreRefreshTemplateSheetDetailsFiles)
        viewModel.RefreshTemplateSheetDetailsFiles();
}

/// <summary>
/// Static because the static change callbacks call it with the instance whose property changed.
/// </summary>
private static void GetFieldFromSelTemplateSheet(DetailSettingsViewModel viewModel)
{
    Logger.LogDebug($"{"DetailSettingsViewModel"}.{"GetFieldFromSelTemplateSheet"}");
    // Only fills fields from the template sheet when that mode is on. Values that are missing or
    // do not parse become 0.0, which IsSettingsGood then rejects for the area (below 1) but
    // accepts for X and Y.
    if (viewModel.UseTemplateSheetParameters == true)
    {
        // The raw parameter text goes straight into the field without parsing, so a value such as
        // "2.5" is shown and is then rejected by IsSettingsGood.
        viewModel.NoOfColumns = DetailSettingTools.GetPropertyOfTemplateSheet(viewModel.SelTemplateSheet, "Detail Columns");

        viewModel.NoOfRows = DetailSettingTools.GetPropertyOfTemplateSheet(viewModel.SelTemplateSheet, "Detail Rows");

        string areaHeight = DetailSettingTools.GetPropertyOfTemplateSheet(viewModel.SelTemplateSheet, "Detail Area Height");
        // double.TryParse uses the current culture, so the decimal separator it accepts depends on
        // the machine settings.
        if (double.TryParse(areaHeight, out double areaHeightTmp))
            viewModel.AreaHeight.UserInputTypeDouble = areaHeightTmp;
        else
        {
            viewModel.AreaHeight.UserInputTypeDouble = 0.0;
        }

        string areaWidth = DetailSettingTools.GetPropertyOfTemplateSheet(viewModel.SelTemplateSheet, "Detail Area Width");
        if (double.TryParse(areaWidth, out double areaWidthTmp))
            viewModel.AreaWidth.UserInputTypeDouble = areaWidthTmp;
        else
        {
            viewModel.AreaWidth.UserInputTypeDouble = 0.0;
        }

        // The insertion point is read in the same way as the area. An unparsable or missing value
        // becomes 0.0, which passes the X and Y checks.
        string initialInsertionPointX = DetailSettingTools.GetPropertyOfTemplateSheet(viewModel.SelTemplateSheet, "Detail Insertion Point X");
        if (double.TryParse(initialInsertionPointX, out double initialInsertionPointXTmp))
            viewModel.X.UserInputTypeDouble = initialInsertionPointXTmp;
        else
        {
            viewModel.X.UserInputTypeDouble = 0.0;
        }

        string initialInsertionPointY = DetailSettingTools.GetPropertyOfTemplateSheet(viewModel.SelTemplateSheet, "Detail Insertion Point Y");
        if (double.TryParse(initialInsertionPointY, out double initialInsertionPointYTmp))
            viewModel.Y.UserInputTypeDouble = initialInsertionPointYTmp;
        else
        {
            viewModel.Y.UserInputTypeDouble = 0.0;
        }

        // Template sheet parameter values are taken as millimetres. With an imperial destination
        // they pass through FromInchesToDisplayDouble based on the source document's unit system;
        // otherwise they are converted to inches only when the source document is imperial. For
        // example, 254 mm becomes 10 in.
        if (viewModel.destinationDoc is object && viewModel.destinationDoc.DisplayUnitSystem == DisplayUnit.IMPERIAL)
        {
            viewModel.AreaHeight.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(viewModel.AreaHeight.UserInputTypeDouble, viewModel.sourceDoc.DisplayUnitSystem, UnitTypeId.Millimeters);
            viewModel.AreaWidth.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(viewModel.AreaWidth.UserInputTypeDouble, viewModel.sourceDoc.DisplayUnitSystem, UnitTypeId.Millimeters);
            viewModel.X.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(viewModel.X.UserInputTypeDouble, viewModel.sourceDoc.DisplayUnitSystem, UnitTypeId.Millimeters);
            viewModel.Y.UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(viewModel.Y.UserInputTypeDouble, viewModel.sourceDoc.DisplayUnitSystem, UnitTypeId.Millimeters);
        }
        else
        {
            // from millimeter to inches (processed in shared code and by Revit API)
            if (viewModel.sourceDoc.DisplayUnitSystem == DisplayUnit.IMPERIAL)
            {
                // For example, an insertion point of 25.4 read from the sheet becomes 1 when the
                // source document is imperial. On a metric source document the millimetre values
                // are kept as they are.
                viewModel.AreaHeight.UserInputTypeDouble = UnitUtils.Convert(viewModel.AreaHeight.UserInputTypeDouble, UnitTypeId.Millimeters, UnitTypeId.Inches);
                viewModel.AreaWidth.UserInputTypeDouble = UnitUtils.Convert(viewModel.AreaWidth.UserInputTypeDouble, UnitTypeId.Millimeters, UnitTypeId.Inches);
                viewModel.X.UserInputTypeDouble = UnitUtils.Convert(viewModel.X.UserInputTypeDouble, UnitTypeId.Millimeters, UnitTypeId.Inches);
                viewModel.Y.UserInputTypeDouble = UnitUtils.Convert(viewModel.Y.UserInputTypeDouble, UnitTypeId.Millimeters, UnitTypeId.Inches);
            }
        }
        // Passing the view model turns on the per-field checks; the parameterless calls only clear
        // the flags.
        viewModel.RefreshFieldNotSetError(viewModel);
    }
}

/// <summary>
/// Clears any message, including ones set by checks that are not about the reference project. The
/// checks set their message again the next time they run.
/// </summary>
private static void OnSelReferenceProjectChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
{
    Logger.LogDebug($"{"DetailSettingsViewModel"}.{"OnSelReferenceProjectChanged"}");
    var viewModel = (DetailSettingsViewModel)d;
    viewModel.ErrorMessage = "";
}


/// <summary>
/// The parameter serves only as a switch and as the source of SelTemplateSheet. The static
/// callbacks pass the same instance that the method runs on.
/// </summary>
private void RefreshFieldNotSetError(DetailSettingsViewModel viewModel = null)
{
    Logger.LogDebug($"{"DetailSettingsViewModel"}.{"RefreshFieldNotSetError"}");
    IsInsertionPointError = false;
    IsNoOfColumnsError = false;
    IsNoOfRowsError = false;
    IsAreaHeightError = false;
    IsAreaWidthError = false;
    // The flags are rechecked against the raw template sheet strings, not the converted values. A
    // literal "0" or an empty value counts as unset, so "0.0" is not flagged. For the insertion
    // point, only emptiness is checked, so 0 is allowed.
    if (UseTemplateSheetParameters && viewModel is object)
    {
        string noOfColumns = DetailSettingTools.GetPropertyOfTemplateSheet(viewModel.SelTemplateSheet, "Detail Columns");

        string areaHeight = DetailSettingTools.GetPropertyOfTemplateSheet(viewModel.SelTemplateSheet, "Detail Area Height");

        string noOfRows = DetailSettingTools.GetPropertyOfTemplateSheet(viewModel.SelTemplateSheet, "Detail Rows");

        string areaWidth = DetailSettingTools.GetPropertyOfTemplateSheet(viewModel.SelTemplateSheet, "Detail Area Width");

        string insertionPointX = DetailSettingTools.GetPropertyOfTemplateSheet(viewModel.SelTemplateSheet, "Detail Insertion Point X");

        string insertionPointY = DetailSettingTools.GetPropertyOfTemplateSheet(viewModel.SelTemplateSheet, "Detail Insertion Point Y");

        // For example, "" and "0" are flagged, while "0.0", "-1" and "abc" are not, because only
        // the literal text is compared.
        if (noOfRows == "0" || string.IsNullOrEmpty(noOfRows))
            IsNoOfRowsError = true;

        if (noOfColumns == "0" || string.IsNullOrEmpty(noOfColumns))
            IsNoOfColumnsError = true;

        if (areaWidth == "0" || string.IsNullOrEmpty(areaWidth))
            IsAreaWidthError = true;

        if (areaHeight == "0" || string.IsNullOrEmpty(areaHeight))
            IsAreaHeightError = true;

        // Either coordinate missing sets the single insertion point flag.
        if (string.IsNullOrEmpty(insertionPointX) || string.IsNullOrEmpty(insertionPointY))
            IsInsertionPointError = true;
    }
}

/// <summary>
/// Clearing first means the list always reflects the current destination document. Both
/// constructors create the collection before this can run.
/// </summary>
public void RefreshAvailablePDFOutputSheetSets()
{
    Logger.LogDebug($"{"DetailSettingsViewModel"}.{"RefreshAvailablePDFOutputSheetSets"}");
    AvailablePDFOutputSheetSets.Clear();
    // With no open destination document the list is left empty, and any saved selections have
    // nothing to apply to.
    if (destinationDoc is not object)
        return;

    foreach (var lotJobSheetSet in SettingTools.GetLotJobSheetSets(destinationDoc))
    {
        // Entries without an underlying sheet set are skipped, so they never appear as rows or get
        // saved.
        if (lotJobSheetSet.ViewSheetSet is not object)
            continue;

        var row = new PDFOutputSheetSetRow
        {
            SheetSetName = lotJobSheetSet.ViewSheetSet.Name
        };

        // If listing the sheets fails, the warning is logged and the row is still added, holding
        // whatever sheets were added before the failure.
        try
        {
            foreach (var view in lotJobSheetSet.ViewSheetSet.OrderedViewList)
            {
                // Only sheets can serve as anchors; any other views in the ordered list are
                // skipped.
                if (view is not ViewSheet viewSheet)
                    continue;

                row.AddSheet(viewSheet.SheetNumber, viewSheet.Name);
            }
        }
        catch (Exception ex)
        {
            Logger.LogWarning($"{"RefreshAvailablePDFOutputSheetSets"}: could not list sheets " +
                             $"for '{row.SheetSetName}' - {ex.Message}");
        }

        AvailablePDFOutputSheetSets.Add(row);
    }
}

public void ApplyPDFOutputSheetSetSelection(DetailSettingsModel model)
{
    Logger.LogDebug($"{"DetailSettingsViewModel"}.{"ApplyPDFOutputSheetSetSelection"}");
    // Matching by sheet-set name ignores case. For a repeated name, the last saved entry wins, and
    // entries with no name are skipped.
    var savedSettings = new Dictionary<string, PDFOutputSheetSetSetting>(StringComparer.OrdinalIgnoreCase);
    if (model?.PDFOutputSheetSets is object)
    {
        foreach (var setting in model.PDFOutputSheetSets)
        {
            if (setting is null || string.IsNullOrEmpty(setting.SheetSetName))
                continue;

            savedSettings[setting.SheetSetName] = setting;
        }
    }

    // Every row is set to either checked or unchecked, so applying a model fully replaces the
    // previous check state.
    foreach (var row in AvailablePDFOutputSheetSets)
    {
        if (savedSettings.TryGetValue(row.SheetSetName, out var setting))
        {
            row.IsChecked = true;
            // The saved anchor sheet number is registered on the row before it is assigned, so a
            // sheet that is no longer listed can still be shown as the selected anchor.
            row.EnsureSheetNumberAvailable(setting.AfterSheetNumber);
            // A null saved anchor becomes an empty string, matching what CopyTo writes for
            // positions other than after a sheet.
            row.AfterSheetNumber = setting.AfterSheetNumber ?? string.Empty;
            row.InsertPosition = setting.InsertPosition;
            row.EnsureAnchorSelected();
        }
        else
        {
            row.IsChecked = false;
        }
    }
}

/// <summary>
/// Each read of the property returns a new RelayCommand instance wired to the same handlers.
/// </summary>
public ICommand OKCommand
{
    get
    {
        return new RelayCommand(OKCommand_Execute, OKCommand_CanExecute);
    }
}
/// <summary>
/// Runs the full validation, which also writes ErrorMessage, so the message changes whenever the
/// command's state is queried.
/// </summary>
private bool OKCommand_CanExecute(object obj)
{
    if (IsSettingsGood()) return true; else return false;
}
private void OKCommand_Execute(object obj)
{
    Logger.LogDebug($"{"DetailSettingsViewModel"}.{"OKCommand_Execute"}");
    // Setting DialogResult to true lets the code that called ShowDialog see a confirmed result.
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
/// <summary>
/// Closes without setting DialogResult, so ShowDialog returns false and the caller does not read
/// back the settings.
/// </summary>
private void CancelCommand_Execute(object obj)
{
    Logger.LogDebug($"{"DetailSettingsViewModel"}.{"CancelCommand_Execute"}");
    ui.Close();
}
public ICommand AddSortSubsortCommand
{
    get
    {
        return new RelayCommand(AddSortSubsortCommand_Execute, AddSortSubsortCommand_CanExecute);
    }
}
/// <summary>
/// Requires a selected, loaded reference project. As a side effect it writes the reference project
/// message.
/// </summary>
private bool AddSortSubsortCommand_CanExecute(object obj)
{
    if (IsSelReferenceProjectGood()) return true; else return false;
}
private void AddSortSubsortCommand_Execute(object obj)
{
    Logger.LogDebug($"{"DetailSettingsViewModel"}.{"AddSortSubsortCommand_Execute"}");
    // A new row is added only when the dialog is confirmed; cancelling leaves the list unchanged.
    var editSortSubSortRow = new EditSortSubSortRow(this.sourceDoc, this, SelReferenceProject);
    var editSortSubSortRowViewModel = editSortSubSortRow.DataContext as SortSubsortRowViewModel;
    if (editSortSubSortRow.ShowDialog() == true)
    {
        // The dialog view model's own SortSubData instance is added to the list, not a copy of it.
        SortSubSortRows.Add(editSortSubSortRowViewModel.SortSubData);
    }
}
public ICommand DeleteSortSubsortCommand
{
    get
    {
        return new RelayCommand(DeleteSortSubsortCommand_Execute, DeleteSortSubsortCommand_CanExecute);
    }
}
/// <summary>
/// Does not depend on the reference project, unlike add and edit, so rows can be deleted even when
/// the link is unloaded.
/// </summary>
private bool DeleteSortSubsortCommand_CanExecute(object obj)
{
    if (SelSortSubSortRow is object) return true; else return false;
}
private void DeleteSortSubsortCommand_Execute(object obj)
{
    Logger.LogDebug($"{"DetailSettingsViewModel"}.{"DeleteSortSubsortCommand_Execute"}");
    if (SelSortSubSortRow is object)
    {
        // Clearing the selection disables the delete and edit commands until another row is
        // picked.
        SortSubSortRows.Remove(SelSortSubSortRow);
        SelSortSubSortRow = null;
    }
}
public ICommand EditSortSubsortCommand
{
    get
    {
        return new RelayCommand(EditSortSubsortCommand_Execute, EditSortSubsortCommand_CanExecute);
    }
}
/// <summary>
/// Both conditions must hold: a loaded reference project and a selected row.
/// </summary>
private bool EditSortSubsortCommand_CanExecute(object obj)
{
    if (IsSelReferenceProjectGood() == false)
        return false;
    else if (SelSortSubSortRow is object)
        return true;
    else return false;
}
private void EditSortSubsortCommand_Execute(object obj)
{
    Logger.LogDebug($"{"DetailSettingsViewModel"}.{"EditSortSubsortCommand_Execute"}");
    if (SelSortSubSortRow == null) return;
    // Unlike the add command, no reference project is passed to the dialog's constructor here.
    var editSortSubSortRow = new EditSortSubSortRow(this.sourceDoc, this);
    var editSortSubSortRowViewModel = editSortSubSortRow.DataContext as SortSubsortRowViewModel;
    if (editSortSubSortRow.ShowDialog() == true)
    {
        // Edits are copied into the selected row instance rather than replacing it, so the row's
        // identity in the list is kept.
        editSortSubSortRowViewModel.SortSubData.CopyTo(SelSortSubSortRow);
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
/// The family is loaded into the source document, not into the destination project.
/// </summary>
private void LoadDetailBubbleFamilyCommand_Execute(object obj)
{
    Logger.LogDebug($"{"DetailSettingsViewModel"}.{"LoadDetailBubbleFamilyCommand_Execute"}");
    // Must be the same name that the first constructor checks with IsFamilyLoaded; otherwise the
    // loaded flag and the actual family would disagree.
    string fileName = "DetailBubble(GarbeRen)";
    string groupName = "Detail Bubble Family";
    string description = "Use this family to designate detailed properties to bubble.";
    IsDetailBubbleFamilyLoaded = ProjectTools.LoadGarbeRenFamily(sourceDoc, fileName, groupName, description);
}

/// <summary>
/// The optional document lets CopyFrom read links from a different document than the source one.
/// With null, the source document is used.
/// </summary>
private void RefreshRevitLinks(Document doc = null)
{
    Logger.LogDebug($"{"DetailSettingsViewModel"}.{"RefreshRevitLinks"}");
    Document docTmp = sourceDoc;
    if (doc is object)
        docTmp = doc;

    ReferenceProjects = new ObservableCollection<RevitLinkModel>(ProjectTools.GetRevitLinks(docTmp));
}

private void RefreshSheetSortsSubsorts(SortType type)
{
    Logger.LogDebug($"{"DetailSettingsViewModel"}.{"RefreshSheetSortsSubsorts"}");
    // Reads from destinationDoc. When called from the destination callback, this merges the new
    // project's sorts into the lists that the source document seeded.
    var newSorts = new ObservableCollection<string>(ProjectTools.GetSortsBySortType(this.destinationDoc, type));
    var propSorts = new ObservableCollection<string>();
    // propSorts aliases the bound collection, so additions show up in the UI. Existing sorts are
    // never removed, and duplicates are skipped.
    if (type == SortType.SheetSort)
        propSorts = SheetSorts;
    else
        propSorts = SheetSubsorts;
    foreach (var sort in newSorts)
    {
        if (!propSorts.Contains(sort))
            propSorts.Add(sort);
    }
}
/// <summary>
/// Replaces the collection, so CopyFrom looks up the saved template sheet again by UniqueId
/// afterwards.
/// </summary>
private void RefreshTitleBlock()
{
    Logger.LogDebug($"{"DetailSettingsViewModel"}.{"RefreshTitleBlock"}");
    TemplateSheets = new ObservableCollection<FamilySymbol>(ProjectTools.GetTitleBlocks(destinationDoc));
}

/// <summary>
/// Replaces the collection in the same way. The view title is picked again by UniqueId in CopyFrom.
/// </summary>
private void RefreshViewTitles()
{
    Logger.LogDebug($"{"DetailSettingsViewModel"}.{"RefreshViewTitles"}");
    TemplateViewTitles = new ObservableCollection<ElementType>(ProjectTools.GetViewTitles(destinationDoc));
}

/// <summary>
/// Public and used as a precondition by the add and edit commands and by IsSettingsGood. A link
/// that is present but not in the Loaded status fails with the reload message.
/// </summary>
public bool IsSelReferenceProjectGood()
{
    Logger.LogDebug($"{"DetailSettingsViewModel"}.{"IsSelReferenceProjectGood"}");
    string labelMessage = "Please select detail reference project.";
    string unloadedMessage = "Please reload detail reference project.";
    if (SelReferenceProject == null)
    {
        ErrorMessage = labelMessage;
        return false;
    }
    else if (SelReferenceProject.Status != RevitLinkModelStatus.Loaded)
    {
        ErrorMessage = unloadedMessage;
        return false;
    }
    else
    {
        // Clears only the messages that this method set, so errors from other checks are not
        // erased.
        if (ErrorMessage == labelMessage || ErrorMessage == unloadedMessage)
            ErrorMessage = "";
        return true;
    }
}
    
/// <summary>
/// The checks run in a fixed order and stop at the first failure, so the user sees one message at a
/// time, beginning with the selections.
/// </summary>
private bool IsSettingsGood()
{
    Logger.LogDebug($"{"DetailSettingsViewModel"}.{"IsSettingsGood"}");
    if (IsSelReferenceProjectGood() == false)
        return false;
    else if (SelTemplateSheet == null)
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
    else if (string.IsNullOrEmpty(Conversions.ToString(X.UserInputTypeDouble)) | Information.IsNumeric(X.UserInputTypeDouble) == false | (Information.IsNumeric(X.UserInputTypeDouble) && Conversions.ToDouble(Conversion.Val(X.UserInputTypeDouble)) < 0d))
    {
        ErrorMessage = "Invalid X-Coordinate.";
        return false;
    }
    else if (string.IsNullOrEmpty(Conversions.ToString(Y.UserInputTypeDouble)) | Information.IsNumeric(Y.UserInputTypeDouble) == false | (Information.IsNumeric(Y.UserInputTypeDouble) && Conversions.ToDouble(Conversion.Val(Y.UserInputTypeDouble)) < 0d))
    {
        ErrorMessage = "Invalid Y-Coordinate.";
        return false;
    }
    else if (string.IsNullOrEmpty(NoOfRows) || Information.IsNumeric(NoOfRows) == false || Conversions.ToInteger(Conversion.Val(NoOfRows)) < 1 || Information.IsNumeric(NoOfRows) && Conversions.ToDouble(Conversion.Val(NoOfRows)) % 1d != 0d)
    {
        ErrorMessage = "Invalid number of rows.";
        return false;
    }
    else if (string.IsNullOrEmpty(NoOfColumns) || Information.IsNumeric(NoOfColumns) == false || Conversions.ToInteger(Conversion.Val(NoOfColumns)) < 1 || Information.IsNumeric(NoOfColumns) && Conversions.ToDouble(Conversion.Val(NoOfColumns)) % 1d != 0d)
    {
        ErrorMessage = "Invalid number of columns.";
        return false;
    }
    else if (AreaWidth == null || Information.IsNumeric(AreaWidth.UserInputTypeDouble) == false || (Information.IsNumeric(AreaWidth.UserInputTypeDouble) && Conversions.ToDouble(Conversion.Val(AreaWidth.UserInputTypeDouble)) < 1d))
    {
        ErrorMessage = "Invalid detail area width.";
        return false;
    }
    else if (AreaHeight == null || Information.IsNumeric(AreaHeight.UserInputTypeDouble) == false || (Information.IsNumeric(AreaHeight.UserInputTypeDouble) && Conversions.ToDouble(Conversion.Val(AreaHeight.UserInputTypeDouble)) < 1d))
    {
        ErrorMessage = "Invalid detail area height.";
        return false;
    }
    else if (Information.IsNumeric(TitleVerticalSpace.UserInputTypeDouble) == false || (Information.IsNumeric(TitleVerticalSpace.UserInputTypeDouble) && Conversions.ToDouble(Conversion.Val(TitleVerticalSpace.UserInputTypeDouble)) < 0d))
    {
        ErrorMessage = "Invalid title space.";
        return false;
    }
    else if (Information.IsNumeric(TitleHorizontalOffset.UserInputTypeDouble) == false || (Information.IsNumeric(TitleHorizontalOffset.UserInputTypeDouble) && Conversions.ToDouble(Conversion.Val(TitleHorizontalOffset.UserInputTypeDouble)) < 0d))
    {
        ErrorMessage = "Invalid title offset.";
        return false;
    }
    else if (string.IsNullOrEmpty(DefaultSortSubData.SheetName))
    {
        ErrorMessage = "Please specify default sheet name.";
        return false;
    }
    else
    {
        // Success clears any leftover message from an earlier failure.
        ErrorMessage = "";
        return true;
    }
}
/// <summary>
/// Repeats the numeric checks of IsSettingsGood without the selection checks and without setting
/// ErrorMessage, so it can run when no reference project, template sheet or view title is chosen.
/// </summary>
public bool IsSettingsGoodForPurging()
{
    Logger.LogDebug($"{"DetailSettingsViewModel"}.{"IsSettingsGoodForPurging"}");
    bool ret = true;
    if (X == null || Y == null) return false;
    // For example, an X of 0 with 2 rows, 3 columns and an area of 100 by 50 passes here even when
    // no template sheet is chosen.
    if (string.IsNullOrEmpty(Conversions.ToString(X.UserInputTypeDouble)) | Information.IsNumeric(X.UserInputTypeDouble) == false | (Information.IsNumeric(X.UserInputTypeDouble) && Conversions.ToDouble(Conversion.Val(X.UserInputTypeDouble)) < 0d)) return false;
    if (string.IsNullOrEmpty(Conversions.ToString(Y.UserInputTypeDouble)) | Information.IsNumeric(Y.UserInputTypeDouble) == false | (Information.IsNumeric(Y.UserInputTypeDouble) && Conversions.ToDouble(Conversion.Val(Y.UserInputTypeDouble)) < 0d)) return false;
    if (string.IsNullOrEmpty(NoOfRows) || Information.IsNumeric(NoOfRows) == false || Conversions.ToInteger(Conversion.Val(NoOfRows)) < 1 || Information.IsNumeric(NoOfRows) && Conversions.ToDouble(Conversion.Val(NoOfRows)) % 1d != 0d) return false;
    if (string.IsNullOrEmpty(NoOfColumns) || Information.IsNumeric(NoOfColumns) == false || Conversions.ToInteger(Conversion.Val(NoOfColumns)) < 1 || Information.IsNumeric(NoOfColumns) && Conversions.ToDouble(Conversion.Val(NoOfColumns)) % 1d != 0d) return false;
    if (string.IsNullOrEmpty(Conversions.ToString(AreaWidth.UserInputTypeDouble)) | Information.IsNumeric(AreaWidth.UserInputTypeDouble) == false | (Information.IsNumeric(AreaWidth.UserInputTypeDouble) && Conversions.ToDouble(Conversion.Val(AreaWidth.UserInputTypeDouble)) < 1d)) return false;
    if (string.IsNullOrEmpty(Conversions.ToString(AreaHeight.UserInputTypeDouble)) | Information.IsNumeric(AreaHeight.UserInputTypeDouble) == false | (Information.IsNumeric(AreaHeight.UserInputTypeDouble) && Conversions.ToDouble(Conversion.Val(AreaHeight.UserInputTypeDouble)) < 1d)) return false;
    if (Information.IsNumeric(TitleVerticalSpace.UserInputTypeDouble) == false || (Information.IsNumeric(TitleVerticalSpace.UserInputTypeDouble) && Conversions.ToDouble(Conversion.Val(TitleVerticalSpace.UserInputTypeDouble)) < 0d)) return false;
    if (Information.IsNumeric(TitleHorizontalOffset.UserInputTypeDouble) == false || (Information.IsNumeric(TitleHorizontalOffset.UserInputTypeDouble) && Conversions.ToDouble(Conversion.Val(TitleHorizontalOffset.UserInputTypeDouble)) < 0d)) return false;
    // As in IsSettingsGood, a missing default sheet name fails the check.
    if (string.IsNullOrEmpty(DefaultSortSubData.SheetName)) return false;

    return ret;
}
/// <summary>
/// Writes the dialog state into an existing model. Null selections leave the model's previous
/// reference project, template sheet and view title values in place.
/// </summary>
public void CopyTo(DetailSettingsModel model)
{
    Logger.LogDebug($"{"DetailSettingsViewModel"}.{"CopyTo"}");
        if (SelReferenceProject != null) model.ReferenceProject = SelReferenceProject.FilePath;
        if (SelTemplateSheet != null) model.TemplateSheetUniqueId = SelTemplateSheet.UniqueId;
        if (SelTemplateViewTitle != null) model.TemplateViewTitleUniqueId = SelTemplateViewTitle.UniqueId;
    model.UseTemplateSheetParameters = UseTemplateSheetParameters;
    model.ReplaceAllExistingDetails = ReplaceAllExistingDetails;
    model.RemoveAllUnassignedDetailsDetailBubbles = RemoveAllUnassignedDetailsDetailBubbles;
    // Conversion.Val reads the leading numeric part. NoOfRows "3" gives 3, and a non-numeric
    // string gives 0, so IsSettingsGood should pass before this is called.
    model.X = Conversions.ToDouble(Conversion.Val(X.UserInputTypeDouble));
    model.Y = Conversions.ToDouble(Conversion.Val(Y.UserInputTypeDouble));
    model.NoOfRows = Conversions.ToInteger(Conversion.Val(NoOfRows));
    model.NoOfColumns = Conversions.ToInteger(Conversion.Val(NoOfColumns));
    model.AreaWidth = Conversions.ToDouble(Conversion.Val(AreaWidth.UserInputTypeDouble));
    model.AreaHeight = Conversions.ToDouble(Conversion.Val(AreaHeight.UserInputTypeDouble));
    model.GroupDetailsBySort = GroupDetailsBySort;
    // The title values are written directly, without Conversion.Val, and only when their
    // UnitViewModel exists.
    if (TitleVerticalSpace != null) model.TitleVerticalOffset = TitleVerticalSpace.UserInputTypeDouble;
    if (TitleHorizontalOffset != null) model.TitleHorizontalOffset = TitleHorizontalOffset.UserInputTypeDouble;
        if (DefaultSortSubData != null)
        {
            model.SheetSort = DefaultSortSubData.Sort;
            model.SheetSubsort = DefaultSortSubData.SubSort;
            model.SheetName = DefaultSortSubData.SheetName;
            // The default row's first sheet number becomes the model's SheetNumber.
            model.SheetNumber = DefaultSortSubData.InitialSheetNumber;
        }
    if (SortSubSortRows.Count > 0)
    {
        // The rows are appended to whatever the model already holds, so a model reused across
        // calls accumulates duplicates.
        foreach (var r in SortSubSortRows) model.SortSubSortRows.Add(r);
    }

    // Copies the list so that later edits to the bound collection do not change the saved model.
    model.TemplateSheetDetailsFiles = new List<TemplateSheetDetailsFile>(TemplateSheetDetailsFiles);
    // SelDestinationProject must be set here, or a NullReferenceException follows.
    model.DestinationProjectGUID = SelDestinationProject.GUID;
    // Built fresh and assigned at the end, so the model's sheet-set list ends up holding only the
    // rows that are checked now.
    var psurSettings = new List<PDFOutputSheetSetSetting>();
    foreach (var row in AvailablePDFOutputSheetSets)
    {
        // Only checked, named rows are saved. The anchor sheet number is kept only when inserting
        // after a specific sheet; for other positions an empty string is stored.
        if (!row.IsChecked || string.IsNullOrEmpty(row.SheetSetName))
            continue;

        psurSettings.Add(new PDFOutputSheetSetSetting
        {
            SheetSetName = row.SheetSetName,
            AfterSheetNumber = row.InsertPosition == DetailSheetInsertPosition.AfterSheet
                ? row.AfterSheetNumber ?? string.Empty
                : string.Empty,
            InsertPosition = row.InsertPosition
        });
    }

    model.PDFOutputSheetSets = psurSettings;
}
/// <summary>
/// The optional document is passed to RefreshRevitLinks. The flag decides whether the saved details
/// files are loaded at the end and whether template sheet changes rebuild them along the way.
/// </summary>
public void CopyFrom(DetailSettingsModel model, Document sourceDocForRevitLink = null, bool getTemplateSheetDetailsFiles = false)
{
    Logger.LogDebug($"{"DetailSettingsViewModel"}.{"CopyFrom"}");
    if (getTemplateSheetDetailsFiles == false)
        ignoreRefreshTemplateSheetDetailsFiles = true;
    // Order matters: the reference project, the project file list and the destination project must
    // be set before the title blocks and view titles, because RefreshTitleBlock and
    // RefreshViewTitles read destinationDoc, which is opened by OnSelDestinationProjectChanged.
    RefreshRevitLinks(sourceDocForRevitLink);
    // Paths are compared with exact, case-sensitive string equality. If none matches,
    // SelReferenceProject keeps whatever value it held before.
    foreach (var refProj in ReferenceProjects)
    {
        if (refProj.FilePath == model.ReferenceProject)
        {
            SelReferenceProject = refProj;
            break;
        }
    }
    // Rebuilds the project list, including the active document entry, before
    // SetSelDestinationProject searches it.
    RefreshRevitProjectFiles();
    // Setting SelDestinationProject fires OnSelDestinationProjectChanged, which closes any
    // previously opened destination document, opens the new one and reloads title blocks, sorts
    // and sheet sets from it.
    SetSelDestinationProject(model);
    // Reads destinationDoc as left by the destination callback, and replaces the list that
    // callback may already have loaded.
    RefreshTitleBlock();
    foreach (var ts in TemplateSheets)
    {
        // Selecting the sheet fires OnSelTemplateSheetChanged while UseTemplateSheetParameters
        // still holds its previous value, so any fields it fills are set again further down.
        if (ts.UniqueId == model.TemplateSheetUniqueId)
        {
            SelTemplateSheet = ts;
            break;
        }
    }
    RefreshViewTitles();
    foreach (var vt in TemplateViewTitles)
    {
        if (vt.UniqueId == model.TemplateViewTitleUniqueId)
        {
            SelTemplateViewTitle = vt;
            break;
        }
    }
    // A title block symbol must be active before its parameters are read or used; Regenerate makes
    // the activation take effect in the document.
    if (SelTemplateSheet is object)
    {
        if (!SelTemplateSheet.IsActive)
        {
            SelTemplateSheet.Activate();
            sourceDoc.Regenerate();
        }
    }

    // This fires OnUseTemplateSheetParametersChanged, which may overwrite X, Y, rows, columns and
    // area from the XML or the template sheet. The assignments below then replace X, Y and the
    // area with new UnitViewModel instances built from the model.
    UseTemplateSheetParameters = model.UseTemplateSheetParameters;
    // Copied straight from the model and not used elsewhere in this view model.
    ReplaceAllExistingDetails = model.ReplaceAllExistingDetails;
    RemoveAllUnassignedDetailsDetailBubbles = model.RemoveAllUnassignedDetailsDetailBubbles;
    X = new UnitViewModel(sourceDoc)
    {
        UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(model.X, sourceDoc.DisplayUnitSystem, UnitTypeId.Millimeters)
    };
    Y = new UnitViewModel(sourceDoc)
    {
        UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(model.Y, sourceDoc.DisplayUnitSystem, UnitTypeId.Millimeters)
    };
    // Rows and columns come from the model as text, for example 4 becomes "4", and overwrite
    // anything the template parameter callback set.
    NoOfRows = model.NoOfRows.ToString();
    NoOfColumns = model.NoOfColumns.ToString();
    AreaWidth = new UnitViewModel(sourceDoc)
    {
        UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(model.AreaWidth, sourceDoc.DisplayUnitSystem, UnitTypeId.Millimeters)
    };
    AreaHeight = new UnitViewModel(sourceDoc)
    {
        UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(model.AreaHeight, sourceDoc.DisplayUnitSystem, UnitTypeId.Millimeters)
    };
    GroupDetailsBySort = model.GroupDetailsBySort;
    TitleVerticalSpace = new UnitViewModel(sourceDoc)
    {
        UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(model.TitleVerticalOffset, sourceDoc.DisplayUnitSystem, UnitTypeId.Millimeters)
    };
    TitleHorizontalOffset = new UnitViewModel(sourceDoc)
    {
        UserInputTypeDouble = ConverterUnit.FromInchesToDisplayDouble(model.TitleHorizontalOffset, sourceDoc.DisplayUnitSystem, UnitTypeId.Millimeters)
    };
    // Must follow the new UnitViewModel assignments above, because hints set on the replaced
    // instances would be lost.
    SetTitleHints(sourceDoc);
        if (DefaultSortSubData != null)
        {
            // The default row is updated in place, so it keeps its link to the shared sort lists.
            DefaultSortSubData.Sort = model.SheetSort;
            DefaultSortSubData.SubSort = model.SheetSubsort;
            DefaultSortSubData.SheetName = model.SheetName;
            DefaultSortSubData.InitialSheetNumber = model.SheetNumber;
        }
    // The saved rows are appended to the existing list without clearing it first.
    if (model.SortSubSortRows.Count > 0)
    {
        foreach (var r in model.SortSubSortRows) SortSubSortRows.Add(r);
    }

    // Rebuilds the rows from the destination document first, so saved selections only apply to
    // sheet sets that still exist there.
    RefreshAvailablePDFOutputSheetSets();
    ApplyPDFOutputSheetSetSelection(model);

    // When false, the details files keep whatever the destination callback loaded, and template
    // sheet changes during this call did not rebuild them.
    if (getTemplateSheetDetailsFiles)   
        RefreshTemplateSheetDetailsFiles(model.TemplateSheetDetailsFiles);
}
/// <summary>
/// Matches the saved GUID against each listed project, picks the first match, and stops there.
/// </summary>
private void SetSelDestinationProject(DetailSettingsModel model)
{
    Logger.LogDebug($"{"DetailSettingsViewModel"}.{"SetSelDestinationProject"}");
    foreach (var pf in ProjectFiles)
    {
        if (pf.GUID == model.DestinationProjectGUID)
        {
            SelDestinationProject = pf;
            break;
        }
    }
    // Runs when no saved destination GUID matched a project file; falls back to the "@Active
    // Document@" entry that RefreshRevitProjectFiles always appends, so First() cannot throw as
    // long as that method ran before this one.
    if (SelDestinationProject is null)
        SelDestinationProject = ProjectFiles.Where(f => f.FileName == ActiveDocumentFileName).First();
}
/// <summary>
/// With a saved list, the current list is replaced and pruned. Without one, the current list is
/// kept and only extended for the selected template sheet.
/// </summary>
private void RefreshTemplateSheetDetailsFiles(List<TemplateSheetDetailsFile> _templateSheetDetailsFiles = null)
{
    Logger.LogDebug($"{"DetailSettingsViewModel"}.{"RefreshTemplateSheetDetailsFiles"}");
    // The first constructor's call reaches this with no template sheet selected, so creating the
    // collection is all it does then.
    if (TemplateSheetDetailsFiles is null)
        TemplateSheetDetailsFiles = new ObservableCollection<TemplateSheetDetailsFile>();

    // prune
    var removeThese = new List<TemplateSheetDetailsFile>();
    // When saved files are supplied, they replace the current list. Entries whose template sheet
    // no longer resolves to a name in the destination document are removed.
    if (_templateSheetDetailsFiles is object)
    {
        TemplateSheetDetailsFiles = new ObservableCollection<TemplateSheetDetailsFile>(_templateSheetDetailsFiles);
        foreach (var tmp in TemplateSheetDetailsFiles)
        {
            // Resolves the sheet name from destinationDoc. An empty name means the template sheet
            // could not be found there.
            tmp.SetTemplateSheetName(destinationDoc);
            if (string.IsNullOrEmpty(tmp.TemplateSheetName))
                removeThese.Add(tmp);
        }
    }

    // Removal happens after the loop, because removing items while enumerating an
    // ObservableCollection throws an InvalidOperationException.
    foreach (var remove in removeThese)
        TemplateSheetDetailsFiles.Remove(remove);

    // end prune

    if (SelTemplateSheet is null)
        return;

    // The query is lazy and is evaluated at the Any() test below, before any new file is added.
    var relevantFiles = TemplateSheetDetailsFiles.Where(tsdf => SelTemplateSheet.UniqueId == tsdf.TemplateSheetUniqueId);
    // The parameters are read from the destination document's sheet for the selected title block.
    // Each parameter maps to its default value text.
    Dictionary<Parameter, string> templateSheetParams = ProjectTools.GetSheetDefaultParameters(destinationDoc, SelTemplateSheet.Id);
    // A template sheet with no default parameters gets no details file, and the selected file is
    // left unchanged.
    if (!templateSheetParams.Any())
        return;

    // Ensures exactly one file exists for the selected template sheet, so the FirstOrDefault below
    // finds it.
    if (!relevantFiles.Any())
    {
        var newFile = new TemplateSheetDetailsFile(destinationDoc, SelTemplateSheet.UniqueId);
        OrganizeParametersIntoTemplateSheetCategories(templateSheetParams, newFile);
        TemplateSheetDetailsFiles.Add(newFile);
    }

    // Every file gets any parameters it lacks. Existing entries keep their values, because entries
    // are only added and never updated.
    foreach (var file in TemplateSheetDetailsFiles)
        OrganizeParametersIntoTemplateSheetCategories(templateSheetParams, file);

    // Picks the first file for the selected sheet; after the step above, one exists when the sheet
    // has parameters.
    SelTemplateSheetDetailsFile = TemplateSheetDetailsFiles?.Where(tsdf => tsdf.TemplateSheetUniqueId == SelTemplateSheet.UniqueId)?.FirstOrDefault();
}

/// <summary>
/// Sorts each parameter into a category named after its parameter group, creating the category or
/// entry only when it is missing.
/// </summary>
private void OrganizeParametersIntoTemplateSheetCategories(Dictionary<Parameter, string> dictParams, TemplateSheetDetailsFile file)
{
    Logger.LogDebug($"{"DetailSettingsViewModel"}.{"OrganizeParametersIntoTemplateSheetCategories"}");
    foreach (var param in dictParams)
    {
        // The category name is the display label of the parameter's group.
        string groupTypeIdName = LabelUtils.GetLabelForGroup(param.Key.Definition.GetGroupTypeId());
        // Categories and entries are matched by lower-cased name, so differences in letter case do
        // not create duplicates.
        var category = file.TemplateSheetDetails.Where(tsdcTmp => string.Compare(tsdcTmp.Name.ToLower(), groupTypeIdName.ToLower()) == 0).ToList();
        TemplateSheetDetailsCategory c = null;
        // The category is created before the exclusion test, so a group that holds only excluded
        // parameters still appears, with no entries.
        if (category.Count < 1)
        {
            c = new TemplateSheetDetailsCategory(groupTypeIdName);
            file.TemplateSheetDetails.Add(c);
        }
        else
        {
            c = category[0];
        }

        string entryName = param.Key.Definition.Name;
        string entryValue = param.Value;
        if (isParameterUseable(entryName) == false)
            continue;

        var entry = c.Entries.Where(tsdeTmp => string.Compare(tsdeTmp.Name.ToLower(), entryName.ToLower()) == 0).ToList();
        // For example, if a file already holds an entry named "Scale" with value "1:10", a new
        // default of "1:5" is ignored and "1:10" stays.
        if (entry.Count < 1)
        {
            var e = new TemplateSheetDetailsEntry(entryName, entryValue);
            c.Entries.Add(e);
        }
    }
}

/// <summary>
/// The comparison is exact and case-sensitive, so "Sheet Name" is excluded but "sheet name" would
/// be kept.
/// </summary>
private bool isParameterUseable(string entryName)
{
    Logger.LogDebug($"{"DetailSettingsViewModel"}.{"isParameterUseable"}");
    // These sheet fields are set by the sort and sheet-name settings, so they are not offered as
    // template sheet details.
    string[] excluded = { "Sheet Name", "Sheet Number", "Sheet Sort", "Sheet Subsort" };
    if (excluded.Contains(entryName))
        return false;
    else
        return true;
}

/// <summary>
/// SelDestinationProject is not reset here, so it may still hold an instance from the previous list
/// until SetSelDestinationProject runs.
/// </summary>
private void RefreshRevitProjectFiles()
{
    Logger.LogDebug($"{"DetailSettingsViewModel"}.{"RefreshRevitProjectFiles"}");
    // The active document pseudo-entry has no GUID; SetSelDestinationProject relies on it being
    // present.
    ProjectFiles = new ObservableCollection<RevitProjectFile>(GarbeRenXml.GetRevitProjectFiles(this.lspecFile));
    // The pseudo-entry is created with only its FileName set.
    var activeDoc = new RevitProjectFile();
    activeDoc.FileName = ActiveDocumentFileName;
    ProjectFiles.Add(activeDoc);
}

/// <summary>
/// Every UnitViewModel must already exist, because each one is dereferenced. Any unit system other
/// than metric gets the inch texts.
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
/// The UnitViewModels are created before SetTitleHints because that method writes to each of them.
/// The collections used by the refresh methods are created before anything can fire a callback that
/// needs them.
/// </summary>
public DetailSettingsViewModel(Document sourceDoc, DetailSettings ui)
{
    this.sourceDoc = sourceDoc;
    this.ui = ui;
    // The UIApplication is needed to open destination project files.
    var uiDoc = new UIDocument(this.sourceDoc);
    this.uiApp = uiDoc.Application;
    // Both the project file list and the destination open depend on this path, so it is set before
    // any refresh.
    this.lspecFile = GarbeRenDefaults.GetGarbeRenXML(this.sourceDoc);
    TitleHorizontalOffset = new UnitViewModel(sourceDoc);
    TitleVerticalSpace = new UnitViewModel(sourceDoc);
    X = new UnitViewModel(sourceDoc);
    Y = new UnitViewModel(sourceDoc);
    AreaWidth = new UnitViewModel(sourceDoc);
    AreaHeight = new UnitViewModel(sourceDoc);
    SetTitleHints(sourceDoc);
    ErrorMessage = "";
    // destinationDoc is still null at this point, so the title block and view title lists built
    // next are rebuilt once a destination project is selected.
    RefreshRevitLinks();
    RefreshRevitProjectFiles();
    RefreshTitleBlock();
    RefreshViewTitles();
    // The initial sorts come from the source document; destination sorts are merged in later on
    // project selection.
    SheetSorts = new ObservableCollection<string>(ProjectTools.GetSortsBySortType(this.sourceDoc, SortType.SheetSort));
    SheetSubsorts = new ObservableCollection<string>(ProjectTools.GetSortsBySortType(this.sourceDoc, SortType.SheetSubsort));
    // Built on the same SheetSorts and SheetSubsorts instances assigned just above.
    DefaultSortSubData = new SortSubSortRowDataModel(SheetSorts, SheetSubsorts);
    SortSubSortRows = new ObservableCollection<SortSubSortRowDataModel>();
    AvailablePDFOutputSheetSets = new ObservableCollection<PDFOutputSheetSetRow>();
    // Uses the same family name as the load command, so the flag matches what that command loads.
    IsDetailBubbleFamilyLoaded = ProjectTools.IsFamilyLoaded(sourceDoc, "DetailBubble(GarbeRen)");
    // With no template sheet selected yet, this only creates the empty collection.
    RefreshTemplateSheetDetailsFiles();
}

/// <summary>
/// No dialog window is set here, so the OK and Cancel commands must not run on an instance built
/// this way.
/// </summary>
public DetailSettingsViewModel(Document sourceDoc)
{
    // Unlike the first constructor, this one sets no input hints, leaves
    // IsDetailBubbleFamilyLoaded at false and does not create TemplateSheetDetailsFiles;
    // RefreshTemplateSheetDetailsFiles creates it on its first call.
    this.sourceDoc = sourceDoc;
    var uiDoc = new UIDocument(this.sourceDoc);
    this.uiApp = uiDoc.Application;
    this.lspecFile = GarbeRenDefaults.GetGarbeRenXML(this.sourceDoc);
    TitleHorizontalOffset = new UnitViewModel(sourceDoc);
    TitleVerticalSpace = new UnitViewModel(sourceDoc);
    X = new UnitViewModel(sourceDoc);
    Y = new UnitViewModel(sourceDoc);
    AreaWidth = new UnitViewModel(sourceDoc);
    AreaHeight = new UnitViewModel(sourceDoc);
    ErrorMessage = "";
    RefreshRevitLinks();
    RefreshRevitProjectFiles();
    RefreshTitleBlock();
    RefreshViewTitles();
    // This replaces the list that RefreshRevitProjectFiles just filled, so this constructor has no
    // "@Active Document@" entry and SetSelDestinationProject would throw on First().
    ProjectFiles = new ObservableCollection<RevitProjectFile>();
    // The sort lists start empty here, unlike the first constructor, which seeds them from the
    // source document.
    SheetSorts = new ObservableCollection<string>();
    SheetSubsorts = new ObservableCollection<string>();
    DefaultSortSubData = new SortSubSortRowDataModel(SheetSorts, SheetSubsorts);
    SortSubSortRows = new ObservableCollection<SortSubSortRowDataModel>();
    AvailablePDFOutputSheetSets = new ObservableCollection<PDFOutputSheetSetRow>();
}
}
}
