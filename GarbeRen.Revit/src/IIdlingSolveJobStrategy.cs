using GarbeRen.Common.Models;

namespace GarbeRen.Revit
{
    /// <summary>
    /// One kind of dispatched job that IdleSolveHandler runs from Revit's Idling event; it picks the
    /// strategy by the note's job type and awaits Execute.
    /// </summary>
    public interface IIdlingSolveJobStrategy
    {
        Task Execute(UIApplication app, DispatchNote dn, DirectoryInfo diDispatch);
    }
}
