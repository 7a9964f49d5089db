/*
 * One piece of a rule: display text, an option selection, an integer part type and a temporary
 * flag.
 */
namespace GarbeRen.DataIsolation.DTOs
{
	public class RulePartDto
	{
		public string DisplayText { get; set; }
		public OptSelDto OptSel { get; set; }
		public int PartType { get; set; }
		public bool IsTmp { get; set; }
	}
}
