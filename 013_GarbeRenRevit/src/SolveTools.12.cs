namespace GarbeRen.Revit
{
    public sealed partial class SolveTools
    {
    }
}
