namespace GarbeRen.Revit;

/// <summary>
/// Hands out the DAO that reads the solved option-set folders for the CAD link views dialog.
/// </summary>
public static class CreateSolvedCADLinkViewsFactory
{
    public static CreateSolvedCADLinkViewsDao Create() => new CreateSolvedCADLinkViewsDao();
}
