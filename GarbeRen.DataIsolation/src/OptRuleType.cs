namespace GarbeRen.DataIsolation;

/// <summary>
/// The kinds of rule part, kept as ints in RulePartDto.PartType; the numbers are those of
/// GarbeRen.Common's RulePart.RulePartType.
/// </summary>
public static class OptRuleType
{
	public const int OptSel = 1;
	public const int Operator = 2;
	public const int Negation = 3;
	public const int OpenParen = 4;
	public const int CloseParen = 5;
}
