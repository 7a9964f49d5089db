namespace GarbeRen.Revit
{
    /// <summary>
    /// Implemented by CreateSolvedCADLinkViewsDao. Its callers use the class itself, so no member is called through
    /// the interface.
    /// </summary>
    public interface ICreateSolvedCADLinkViewsDao
    {
    }
}
