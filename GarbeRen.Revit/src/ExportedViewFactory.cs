namespace GarbeRen.Revit;

/// <summary>
/// Hands out the DAO that writes and reads the exported-view XML files beside exported drawings.
/// </summary>
public static class ExportedViewFactory
{
    public static ExportedViewDao Create() => new ExportedViewDao();
}
