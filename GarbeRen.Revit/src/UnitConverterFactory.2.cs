using Autodesk.Revit.DB;

namespace GarbeRen.Revit
{
    /// <summary>
    /// A factory providing a unit converter implementation
    /// </summary>
    public class UnitConverterFactory
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public UnitConverterFactory()
        {
        }

        /// <summary>
        /// Creates unit converter based on type
        /// </summary>
        /// <param name="unitId">The Revit ID of the display unit</param>
        /// <param name="metricUnitType">The optional metric unit type</param>
        /// <returns>A unit converter object which holds all length conversion logic within itself</returns>
        public static IUnitConverter CreateConverter(DisplayUnit unitId, ForgeTypeId? metricUnitType = null)
        {
            // Any value other than METRIC, including unrecognized ones, produces an imperial
            // converter.
            if (unitId == DisplayUnit.IMPERIAL)
                return new ImperialUnitConverter();

            // metricUnitType is passed through unchanged and may be null. How null is handled is
            // up to MetricUnitConverter.
            if (unitId == DisplayUnit.METRIC)
                return new MetricUnitConverter(metricUnitType);
            else // Treat as imperial for default
                return new ImperialUnitConverter();
        }
    }
}
