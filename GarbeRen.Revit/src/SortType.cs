namespace GarbeRen.Revit
{
    /// <summary>
    /// Which browser sort parameter of a view or sheet is read or listed.
    /// </summary>
    public enum SortType
    {
        ViewSort,
        ViewSubsort,
        SheetSort,
        SheetSubsort
    }
}
