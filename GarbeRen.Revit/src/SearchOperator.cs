namespace GarbeRen.Revit
{
    /// <summary>
    /// Comparison offered by the Pipeline option search box.
    /// </summary>
    public enum SearchOperator
    {
        Contains,
        DoesNotContain,
        EqualTo,
        NotEqualTo
    }
}
