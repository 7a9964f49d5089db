namespace GarbeRen.Revit
{
    /// <summary>
    /// Implemented by ExportedViewDao. Its callers use the class itself, so no member is called through
    /// the interface.
    /// </summary>
    public interface IExportedViewDao
    {
    }
}
