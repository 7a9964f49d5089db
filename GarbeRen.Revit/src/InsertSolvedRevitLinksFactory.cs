namespace GarbeRen.Revit;

/// <summary>
/// Hands out the DAO that lists the solved Revit models of an option set for the insert dialog.
/// </summary>
public static class InsertSolvedRevitLinksFactory
{
    public static InsertSolvedRevitLinksDao Create() => new InsertSolvedRevitLinksDao();
}
