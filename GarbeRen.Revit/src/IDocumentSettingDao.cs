namespace GarbeRen.Revit
{
    /// <summary>
    /// Implemented by DocumentSettingDao. Its callers use the class itself, so no member is called through
    /// the interface.
    /// </summary>
    public interface IDocumentSettingDao
    {
    }
}
