using Autodesk.Revit.UI;

namespace GarbeRen.Revit
{
    public partial class SolveHandler : IExternalEventHandler
    {
    }
}
