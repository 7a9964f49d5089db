namespace GarbeRen.Revit
{
    /// <summary>
    /// Which list of view groups a project setting holds: the views solved, or the views exported.
    /// </summary>
    public enum ViewGroupType
    {
        SolveViews,
        ExportViews
    }
}
