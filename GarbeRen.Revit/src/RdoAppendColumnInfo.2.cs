using System.Collections.Generic;

namespace GarbeRen.Revit
{
	/// <summary>
	/// Column info used when combining options into a unified vertical stack.
	/// </summary>
	public class RdoAppendColumnInfo
	{
		/// <summary>
		/// RuleCodes starts as an empty list so callers can add to it without a null check.
		/// </summary>
		public RdoAppendColumnInfo() => RuleCodes = new List<string>();
		/// <summary>
		/// Horizontal centre of the column, in the same units as OptionGapFt.
		/// </summary>
		public double XCentre { get; set; }
		public int RowCount { get; set; }
		public List<string> RuleCodes { get; set; }
		public string DisplayLabel { get; set; }
		/// <summary>Vertical gap in feet between option blocks in this column.</summary>
		public double OptionGapFt { get; set; }
	}
}
