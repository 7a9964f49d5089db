/*
 * Names a sheet set with a string insert position and an after-sheet number.
 */
namespace GarbeRen.DataIsolation.DTOs
{
	public class RevitPDFOutputSheetSetDto
	{
		public string SheetSetName { get; set; }
		public string InsertPosition { get; set; }
		public string AfterSheetNumber { get; set; }
	}
}
