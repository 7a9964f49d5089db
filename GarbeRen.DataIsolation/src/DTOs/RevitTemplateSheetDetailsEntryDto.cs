/*
 * One name and value pair within a template sheet detail category.
 */
namespace GarbeRen.DataIsolation.DTOs
{
	public class RevitTemplateSheetDetailsEntryDto
	{
		public string Name { get; set; }
		public string Value { get; set; }
	}
}
