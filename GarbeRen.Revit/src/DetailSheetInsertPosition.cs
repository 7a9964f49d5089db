namespace GarbeRen.Revit
{
    /// <summary>
    /// Where new detail sheets go in the sheet order: first, after a given sheet, or last.
    /// </summary>
    public enum DetailSheetInsertPosition
    {
        AtStart,
        AfterSheet,
        AtEnd
    }
}
