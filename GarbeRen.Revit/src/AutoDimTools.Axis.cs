/*
 * Defines string constants naming the X and Y axes.
 */
namespace GarbeRen.Revit;

public sealed partial class AutoDimTools
{
}

public class Axis
{
    public const string X = "X";
    public const string Y = "Y";
}
