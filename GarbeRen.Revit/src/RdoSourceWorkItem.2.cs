using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit
{
	/// <summary>
	/// Represents a single unit of work in the RDO conversion: one source .rvt plus
	/// the set of DesignOptions inside it that the user has chosen to convert.
	/// </summary>
	internal class RdoSourceWorkItem
	{
		public RdoSourceWorkItem()
		{
			// Starts empty, so no MainModelOptions are included unless ids are added.
			IncludeMMByOptionId = new HashSet<ElementId>();
			// NaN marks a gap that has not been set, since zero is a valid gap; test with
			// double.IsNaN, because NaN never equals itself.
			OptionGapFt = double.NaN;
			FileGapFt = double.NaN;
		}
		/// <summary>Path of the source .rvt.</summary>
		public string SrcPath { get; set; }

		/// <summary>Opened Document for this source, if available.</summary>
		public Document SrcDoc { get; set; }

		/// <summary>True when SrcDoc must be closed after processing.</summary>
		public bool NeedsClose { get; set; }

		/// <summary>The DesignOptions the user selected for this source file.</summary>
		public List<DesignOption> SelectedOptions { get; set; }

		/// <summary>The user's delete-after-combine choice.</summary>
		public bool DeleteOriginals { get; set; }

		/// <summary>Ref planes resolved on the source file. Null when unresolved.</summary>
		public ReferencePlane ToPlane1 { get; set; }
		/// <summary>
		/// Paired with ToPlane1; both stay null when not resolved on the source file.
		/// </summary>
		public ReferencePlane ToPlane2 { get; set; }

		/// <summary>Names of instance parameters on Project Info used to stamp
		/// the output: option code and model prefix.</summary>
		public string OptionNameParamName { get; set; }
		/// <summary>
		/// Names a Project Info instance parameter used to stamp the model prefix on the output.
		/// </summary>
		public string PrefixParamName { get; set; }

		/// <summary>
		/// OptionIds of MainModelOptions included for this source file.
		/// </summary>
		public HashSet<ElementId> IncludeMMByOptionId { get; set; }

		/// <summary>Vertical gap in feet between option blocks for this source file.
		/// NaN when not set.</summary>
		public double OptionGapFt { get; set; }

		/// <summary>Vertical gap in feet between lot blocks for this source file.
		/// NaN when not set.</summary>
		public double FileGapFt { get; set; }

		/// <summary>Column this file's block is appended to, if any.</summary>
		public RdoAppendColumnInfo AppendToColumn { get; set; }
	}
}
