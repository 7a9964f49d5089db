using System.Collections.Generic;

namespace GarbeRen.Revit.Models;

/// <summary>
/// The detail-management settings kept in the project's settings file: the master detail project,
/// the template sheet and view title, the grid the collected details are laid out in, the default
/// sheet sort and naming, the sort rows, the template files and the PDF sheet sets.
/// </summary>
public class DetailSettingsModel
{
    public string ReferenceProject { get; set; }
    public string TemplateSheetUniqueId { get; set; }
    public string TemplateViewTitleUniqueId { get; set; }
    public string DestinationProjectGUID { get; set; }
    public bool UseTemplateSheetParameters { get; set; }
    public bool ReplaceAllExistingDetails { get; set; }
    public bool RemoveAllUnassignedDetailsDetailBubbles { get; set; }
    public double X { get; set; }
    public double Y { get; set; }
    public int NoOfRows { get; set; }
    public int NoOfColumns { get; set; }
    public double AreaWidth { get; set; }
    public double AreaHeight { get; set; }
    public double TitleVerticalOffset { get; set; }
    public double TitleHorizontalOffset { get; set; }
    public string SheetSort { get; set; }
    public string SheetSubsort { get; set; }
    public string SheetName { get; set; }
    public string SheetNumber { get; set; }
    public bool GroupDetailsBySort { get; set; }
    /// <summary>
    /// The lists start empty: CopyTo adds rows to SortSubSortRows of a fresh model.
    /// </summary>
    public List<SortSubSortRowDataModel> SortSubSortRows { get; set; } = new List<SortSubSortRowDataModel>();
    public List<TemplateSheetDetailsFile> TemplateSheetDetailsFiles { get; set; } = new List<TemplateSheetDetailsFile>();
    public List<PDFOutputSheetSetSetting> PDFOutputSheetSets { get; set; } = new List<PDFOutputSheetSetSetting>();
}
