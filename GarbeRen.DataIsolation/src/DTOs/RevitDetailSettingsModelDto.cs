/*
 * Holds settings for laying details onto Revit sheets: reference and template identifiers,
 * placement flags, a grid given by row and column counts with area size and title offsets, sheet
 * naming and sorting, and lists of sort rows, template sheet files and PDF sheet sets.
 */
using System.Collections.Generic;

namespace GarbeRen.DataIsolation.DTOs
{
	public class RevitDetailSettingsModelDto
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
		/// These three lists start empty, so reading them needs no null check unless a caller
		/// assigns null.
		/// </summary>
		public List<RevitSortSubSortRowDataModelDto> SortSubSortRows { get; set; } = new();
		public List<RevitTemplateSheetDetailsFileDto> TemplateSheetDetailsFiles { get; set; } = new();
		public List<RevitPDFOutputSheetSetDto> PDFOutputSheetSets { get; set; } = new();
	}
}
