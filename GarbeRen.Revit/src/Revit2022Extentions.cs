namespace GarbeRen.Revit;

/// <summary>
/// Integer parameter values that the Revit API exposes through no enum of its own, named so that
/// ProjectTools.GetParameterEnumValues can offer them as choices (name and stored value).
/// </summary>
public static class Revit2022Extentions
{
    /// <summary>
    /// Values of a view's Show Hidden Lines parameter (SHOW_HIDDEN_LINES).
    /// </summary>
    public enum ShowHiddenLinesValues
    {
        None = 0,
        ByDiscipline = 1,
        All = 2
    }

    /// <summary>
    /// Where a leader or a dimension's reference line attaches to its text (LEADER_LINE,
    /// DIM_REFERENCE_ATTACHMENT_DIMLINE_1).
    /// </summary>
    public enum LeaderAtachement
    {
        Top = 0,
        Midpoint = 1,
        Bottom = 2
    }
}
