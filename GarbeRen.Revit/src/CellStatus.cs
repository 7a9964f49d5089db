namespace GarbeRen.Revit
{
    /// <summary>
    /// State of one cell of the details grid on a detail sheet. A new grid array holds Empty.
    /// </summary>
    public enum CellStatus
    {
        Empty,
        Full
    }
}
