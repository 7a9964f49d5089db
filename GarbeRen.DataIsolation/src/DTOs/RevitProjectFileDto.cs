/*
 * Describes one Revit project file in a solve: source and solved paths and names, solve order,
 * rule, mirroring and display flags, a GUID and cloud identifiers.
 */
namespace GarbeRen.DataIsolation.DTOs
{
	public class RevitProjectFileDto
	{
		public string SourceFilePath { get; set; }
		public string SolvedFilePath { get; set; }
		public string SolveOrder { get; set; }
		public string FileName { get; set; }
		public string SolvedFileName { get; set; }
		public string Rule { get; set; }
		public bool DontMirror { get; set; }
		public bool IsExpanded { get; set; }
		public bool IsEnabled { get; set; }
		public string GUID { get; set; }
		public string ToolTip { get; set; }
		public string ProjectId { get; set; }
		public string FolderId { get; set; }
		public string RevitProjectGuid { get; set; }
		public string RevitModelGuid { get; set; }
		public bool IsCloudModel { get; set; }

		// Constructors
		public RevitProjectFileDto(string _solveorder, string _name, string _solvedname, string _rule, bool _dontmirror, string _id)
		{
			// Strings this constructor does not receive start empty rather than null, IsExpanded
			// and IsEnabled start true, and IsCloudModel starts false.
			SourceFilePath = "";
			SolvedFilePath = "";
			SolveOrder = _solveorder;
			FileName = _name;
			SolvedFileName = _solvedname;
			Rule = _rule;
			DontMirror = _dontmirror;
			IsExpanded = true;
			IsEnabled = true;
			GUID = _id;
			ToolTip = "";
			ProjectId = "";
			FolderId = "";
			RevitProjectGuid = "";
			RevitModelGuid = "";
			IsCloudModel = false;
		}

		/// <summary>
		/// Leaves all strings null and all flags false, unlike the other constructor.
		/// </summary>
		public RevitProjectFileDto() { }
	}
}
