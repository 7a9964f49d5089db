using Autodesk.Revit.DB;
using GarbeRen.Revit.Helpers;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Converts user length text into the internal unit for one metric unit type chosen at
    /// construction; the hint and unit name are computed from that type.
    /// </summary>
    public class MetricUnitConverter : IUnitConverter
    {
        private readonly ForgeTypeId _unitType;
        private readonly string _formatHint;

        /// <summary>
        /// A null unit type falls back to millimeters, so the converter always has a unit and a
        /// matching hint.
        /// </summary>
        public MetricUnitConverter(ForgeTypeId unitType = null)
        {
            _unitType = unitType ?? Autodesk.Revit.DB.UnitTypeId.Millimeters;
            _formatHint = GetFormatHint(_unitType);
        }
        private string GetFormatHint(ForgeTypeId unitType)
        {
            GarbeRen.Logging.Logger.LogDebug($"{nameof(MetricUnitConverter)}.{nameof(GetFormatHint)}");

            // Any unit other than millimeters, centimeters or meters gets the millimeter hint,
            // matching the millimeter fallback in GetUnitName.
            if (unitType == Autodesk.Revit.DB.UnitTypeId.Millimeters)
                return "Enter values in integer millimeters without the millimeters symbol.";
            else if (unitType == Autodesk.Revit.DB.UnitTypeId.Centimeters)
                return "Enter values in integer centimeters without the centimeters symbol.";
            else if (unitType == Autodesk.Revit.DB.UnitTypeId.Meters)
                return "Enter values in integer meters without the meters symbol.";
            else
            {
                // Default fallback
                return "Enter values in integer millimeters without the millimeters symbol.";
            }
        }

        public string FormatHint => _formatHint;
        public ForgeTypeId UnitType => _unitType;

        /// <summary>
        /// Returns true only when the document's units, with length in _unitType, accept the input; msg is set on a
        /// parse failure and cleared to empty if an exception is thrown, leaving output as it was
        /// or as TryParse left it.
        /// </summary>
        public bool ConvertToInternalUnit(Document doc, string input, ref double output, ref string msg)
        {
            try
            {
                GarbeRen.Logging.Logger.LogDebug($"{nameof(MetricUnitConverter)}.{nameof(ConvertToInternalUnit)}");

                Autodesk.Revit.DB.Units units = doc.GetUnits();
                units.SetFormatOptions(Autodesk.Revit.DB.SpecTypeId.Length, new Autodesk.Revit.DB.FormatOptions(_unitType));
                // TryParse reads a bare number in _unitType and honors a unit suffix; on success the
                // value it writes to output is expressed in _unitType and turned into inches below.
                bool success = Autodesk.Revit.DB.UnitFormatUtils.TryParse(units, Autodesk.Revit.DB.SpecTypeId.Length, input, out output);

                if (!success)
                    msg = string.Format("Invalid input format. Please use a valid decimal {0}.", GetUnitName(_unitType));
                else
                {
                    // Convert to inches
                    output = ConverterUnit.FromDisplayToInchesDouble(Autodesk.Revit.DB.UnitUtils.ConvertFromInternalUnits(output, _unitType), Autodesk.Revit.DB.DisplayUnit.IMPERIAL, _unitType);
                }
                return success;
            }
            catch (System.Exception)
            {
                // An exception yields false with an empty message, so callers cannot tell it apart
                // from a parse failure by msg content.
                msg = string.Empty;
                return false;
            }
        }

        private string GetUnitName(ForgeTypeId unitType)
        {
            GarbeRen.Logging.Logger.LogDebug($"{nameof(MetricUnitConverter)}.{nameof(GetUnitName)}");

            if (unitType == Autodesk.Revit.DB.UnitTypeId.Millimeters)
                return "millimeters";
            else if (unitType == Autodesk.Revit.DB.UnitTypeId.Centimeters)
                return "centimeters";
            else if (unitType == Autodesk.Revit.DB.UnitTypeId.Meters)
                return "meters";
            else
                return "millimeters";
        }
    }
}
