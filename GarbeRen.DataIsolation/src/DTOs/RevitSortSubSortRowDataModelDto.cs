/*
 * One sort and subsort row with a sheet name and initial sheet number; the Sorts and Subsorts
 * lists have no initializer and start null.
 */
using System.Collections.Generic;

namespace GarbeRen.DataIsolation.DTOs
{
	public class RevitSortSubSortRowDataModelDto
	{
		public string Sort { get; set; }
		public string SubSort { get; set; }
		public string SheetName { get; set; }
		public string InitialSheetNumber { get; set; }
		public List<string> Sorts { get; set; }
		public List<string> Subsorts { get; set; }
	}
}
