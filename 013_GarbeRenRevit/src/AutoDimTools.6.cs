namespace GarbeRen.Revit
{
    public sealed partial class AutoDimTools
    {
    }
}
