/*
 * A named category of template sheet detail entries; its entry list starts empty.
 */
using System.Collections.Generic;

namespace GarbeRen.DataIsolation.DTOs
{
	public class RevitTemplateSheetDetailsCategoryDto
	{
		public string Name { get;set; }
		public List<RevitTemplateSheetDetailsEntryDto> Entries { get; set; } = new();
	}
}
