/*
 * Plain settings holder with boolean flags, two double limits and a database name string, with no
 * defaults or logic.
 */
namespace GarbeRen.DataIsolation.DTOs
{
	public class ProjectSettingsDto
	{
		public bool IsRotatedPlan { get; set; }
		public double CenterLabelMaxObjectExtents { get; set; }
		public double GroupLabelsMaxObjectDistance { get; set; }
		public bool IgnoreWarningsWithoutResolutions { get; set; }
		public bool ExportDrawings { get; set; }
		public string XrayDatabase { get; set; }
		public bool ReloadLinkedDrawingsAfterSolve { get; set; }
	}
}
