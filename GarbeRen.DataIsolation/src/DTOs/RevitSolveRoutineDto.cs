/*
 * Describes one Revit solve routine: a double sort order, integer phase and type codes, a path
 * that may be relative, a rule, an enabled flag and a GUID.
 */
namespace GarbeRen.DataIsolation.DTOs
{
	public class RevitSolveRoutineDto
	{
		public double SortOrder { get; set; }
		public int SolvePhase { get; set; }
		public int RoutineType { get; set; }
		public string RoutinePath { get; set; }
		public bool IsRelativePath { get; set; }
		public string Rule { get; set; }
		public bool IsEnabled { get; set; }
		public string GUID { get; set; }
	}
}
