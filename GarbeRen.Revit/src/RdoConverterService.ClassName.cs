namespace GarbeRen.Revit;

public partial class RdoConverterService
{
    /// <summary>The class name that the converter's log lines start with.</summary>
    private const string ClassName = nameof(RdoConverterService);
}
