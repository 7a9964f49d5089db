namespace GarbeRen.Revit
{
    public static partial class AutoDimTools
    {
    }
}
