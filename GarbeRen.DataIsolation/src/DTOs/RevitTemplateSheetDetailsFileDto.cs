/*
 * Groups detail categories under one template sheet, identified by name and unique id; the
 * category list starts empty.
 */
using System.Collections.Generic;

namespace GarbeRen.DataIsolation.DTOs
{
	public class RevitTemplateSheetDetailsFileDto
	{
		public string TemplateSheetName { get; set; }
		public string TemplateSheetUniqueId { get; set; }
		public List<RevitTemplateSheetDetailsCategoryDto> TemplateSheetDetails { get; set; } = new();
	}
}
