using Autodesk.Revit.DB;
using Autodesk.Revit.UI;


namespace GarbeRen.Revit
{
    /// <summary>
    /// Factory to produce the correct implementation based on the context.
    /// </summary>
    public class UnitConverterFactory
    {
        /// <summary>
        /// Any value other than METRIC gets the imperial converter. metricUnitType is read only on
        /// the metric path and defaults to null.
        /// </summary>
        public static IUnitConverter CreateConverter(DisplayUnit unitId, ForgeTypeId metricUnitType = null)
        {
            if (unitId == DisplayUnit.IMPERIAL)
            {
                // Always return fractional inches in Imperial, even in metric mode
                return new ImperialUnitConverter();
            }
            else if (unitId == DisplayUnit.METRIC)
            {
                return new MetricUnitConverter(metricUnitType);
            }
            else
            {
                // Shouldn't use units beyond Imperial/Metric - But keeping this for backup in case something does
                return new ImperialUnitConverter();
            }
        }
    }
}
