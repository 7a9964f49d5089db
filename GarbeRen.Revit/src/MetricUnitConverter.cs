/*
 * Turns user text into a length in inches for a Revit document. Bare numbers are read in one
 * metric unit, which is fixed at construction and falls back to millimeters. A matching input hint
 * is cached for FormatHint. ConvertToInternalUnit parses with the document's length units
 * overridden, then rescales through ConverterUnit, and reports failures as false rather than as
 * exceptions.
 */
using Autodesk.Revit.DB;
using GarbeRen;
using GarbeRen.Revit.Helpers;

namespace GarbeRen.Revit;

public class MetricUnitConverter : IUnitConverter
{
    private readonly ForgeTypeId _unitType;
    private readonly string _formatHint;
    /// <summary>
    /// A null unitType means millimeters. The hint is computed once here, so FormatHint always
    /// matches the unit fixed at construction.
    /// </summary>
    public MetricUnitConverter(ForgeTypeId? unitType = null)
    {
        _unitType = unitType ?? UnitTypeId.Millimeters;
        _formatHint = GetFormatHint(_unitType );
    }
    private string GetFormatHint(ForgeTypeId unitType)
    {
        Logger.LogDebug("MetricUnitConverter" + "." + "GetFormatHint");
        // Any unit other than centimeters or meters, such as feet, gets the millimeter wording,
        // the same fallback GetUnitName uses.
        if (unitType == UnitTypeId.Millimeters)
            return "Enter values in integer millimeters without the millimeters symbol.";
        if (unitType == UnitTypeId.Centimeters)
            return "Enter values in integer centimeters without the centimeters symbol.";
        else if (unitType == UnitTypeId.Meters)
            return "Enter values in integer meters without the meters symbol.";
        else
            return "Enter values in integer millimeters without the millimeters symbol.";
    }
    public string FormatHint => _formatHint;
    public ForgeTypeId UnitType { get => _unitType; }

    public bool ConvertToInternalUnit(Document doc, string input, ref double output, ref string msg)
    {
        // Stays false unless TryParse succeeds, so every path that throws reports failure.
        bool result = false;        
        try
        {
            Logger.LogDebug("MetricUnitConverter" + "." + "ConvertToInternalUnit");
            Units units = doc.GetUnits();

            // TryParse uses the document units with length set to _unitType, so a bare number is
            // read in _unitType and a unit suffix is honored. On success, the parsed value is
            // expressed in _unitType and converted to inches. For example, "250mm" gives 250 mm.
            units.SetFormatOptions(SpecTypeId.Length, new FormatOptions(_unitType));
            // output is passed as an out argument, so the caller's value is overwritten even when
            // parsing fails.
            result = UnitFormatUtils.TryParse(units, SpecTypeId.Length, input, out output);
            if (!result)
            {
                // msg is written only on failure; on success the caller's message is left as it
                // was.
                msg = $"Invalid input format. Please use a valid decimal {GetUnitName(_unitType)}.";
            }
            else
                output = ConverterUnit.FromDisplayToInchesDouble(UnitUtils.ConvertFromInternalUnits(output, _unitType), DisplayUnit.IMPERIAL, _unitType);
        }
        catch (Exception ex)
        {
            // An exception from the Revit calls or the conversion gives the caller false with an
            // empty message, whereas a parse failure names the unit.
            msg = string.Empty;
            result = false;
        }
        return result;
    }
    private string GetUnitName(ForgeTypeId unitType)
    {
        Logger.LogDebug("MetricUnitConverter" + "." + "GetUnitName");
        if (unitType == UnitTypeId.Millimeters)
            return "millimeters";
        if (unitType == UnitTypeId.Centimeters)
            return "centimeters";
        else if (unitType == UnitTypeId.Meters)
            return "meters";
        else
            return "millimeters";
    }
}
