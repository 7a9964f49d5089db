using Autodesk.Revit.DB;

namespace GarbeRen.Revit;

/// <summary>
/// Turns a length typed by the user into Revit internal units, in the unit the converter works in
/// (UnitConverterFactory picks the imperial or the metric one for the document).
/// </summary>
public interface IUnitConverter
{
    ForgeTypeId UnitType { get; }
    string FormatHint { get; }
    bool ConvertToInternalUnit(Document doc, string input, ref double output, ref string msg);
}
