// Stand-in for the Revit API (RevitAPI.dll): units. UnitTypeId/SpecTypeId/GroupTypeId name units
// and specs; UnitUtils converts between a unit and the internal units (feet for length, radians for
// angles); Units/FormatOptions give a document's display unit per spec; UnitFormatUtils formats and
// parses numbers in that unit.
using System;
using System.Collections.Generic;
using System.Globalization;

namespace Autodesk.Revit.DB
{
    public static class UnitTypeId
    {
        public static ForgeTypeId Feet { get; } = new ForgeTypeId("autodesk.unit.unit:feet-1.0.1");
        public static ForgeTypeId Inches { get; } = new ForgeTypeId("autodesk.unit.unit:inches-1.0.1");
        public static ForgeTypeId Millimeters { get; } = new ForgeTypeId("autodesk.unit.unit:millimeters-1.0.1");
        public static ForgeTypeId Centimeters { get; } = new ForgeTypeId("autodesk.unit.unit:centimeters-1.0.1");
        public static ForgeTypeId Meters { get; } = new ForgeTypeId("autodesk.unit.unit:meters-1.0.1");
        public static ForgeTypeId Degrees { get; } = new ForgeTypeId("autodesk.unit.unit:degrees-1.0.1");
        public static ForgeTypeId Radians { get; } = new ForgeTypeId("autodesk.unit.unit:radians-1.0.1");
        public static ForgeTypeId Custom { get; } = new ForgeTypeId("autodesk.unit.unit:custom-1.0.0");
        public static ForgeTypeId General { get; } = new ForgeTypeId("autodesk.unit.unit:general-1.0.1");
    }

    public static class SpecTypeId
    {
        public static ForgeTypeId Length { get; } = new ForgeTypeId("autodesk.spec.aec:length-2.0.0");
        public static ForgeTypeId Angle { get; } = new ForgeTypeId("autodesk.spec.aec:angle-2.0.0");
        public static ForgeTypeId Number { get; } = new ForgeTypeId("autodesk.spec:spec.float64-2.0.0");
        public static ForgeTypeId Custom { get; } = new ForgeTypeId("autodesk.spec:custom-1.0.0");
        public static class Boolean
        {
            public static ForgeTypeId YesNo { get; } = new ForgeTypeId("autodesk.spec:spec.bool-1.0.0");
        }
        public static ForgeTypeId String { get; } = new ForgeTypeId("autodesk.spec:spec.string-2.0.0");
        public static ForgeTypeId Int { get; } = new ForgeTypeId("autodesk.spec:spec.int64-2.0.0");
    }

    public static class GroupTypeId
    {
        public static ForgeTypeId Data { get; } = new ForgeTypeId("autodesk.parameter.group:data-1.0.0");
        public static ForgeTypeId Constraints { get; } = new ForgeTypeId("autodesk.parameter.group:constraints-1.0.0");
        public static ForgeTypeId Text { get; } = new ForgeTypeId("autodesk.parameter.group:text-1.0.0");
    }

    public static class UnitUtils
    {
        // Internal units per one of the unit: feet for lengths, radians for angles.
        private static readonly Dictionary<string, double> factor = new Dictionary<string, double>
        {
            [UnitTypeId.Feet.TypeId] = 1.0,
            [UnitTypeId.Inches.TypeId] = 1.0 / 12.0,
            [UnitTypeId.Millimeters.TypeId] = 1.0 / 304.8,
            [UnitTypeId.Centimeters.TypeId] = 1.0 / 30.48,
            [UnitTypeId.Meters.TypeId] = 1.0 / 0.3048,
            [UnitTypeId.Degrees.TypeId] = Math.PI / 180.0,
            [UnitTypeId.Radians.TypeId] = 1.0,
            [UnitTypeId.Custom.TypeId] = 1.0,
            [UnitTypeId.General.TypeId] = 1.0,
        };

        private static double Factor(ForgeTypeId unit) =>
            unit != null && factor.TryGetValue(unit.TypeId, out var f) ? f : throw new Autodesk.Revit.Exceptions.ArgumentException($"'{unit?.TypeId}' is not a unit.");

        public static bool IsUnit(ForgeTypeId unitTypeId) => unitTypeId != null && factor.ContainsKey(unitTypeId.TypeId);
        public static double ConvertToInternalUnits(double value, ForgeTypeId unitTypeId) => value * Factor(unitTypeId);
        public static double ConvertFromInternalUnits(double value, ForgeTypeId unitTypeId) => value / Factor(unitTypeId);
        /// <summary>
        /// Units of different kinds are not checked here, so degrees convert to feet by their
        /// factors alone, unlike the Revit API, which throws when the two units are not compatible.
        /// </summary>
        public static double Convert(double value, ForgeTypeId currentUnitTypeId, ForgeTypeId desiredUnitTypeId) =>
            value * Factor(currentUnitTypeId) / Factor(desiredUnitTypeId);
    }

    public class FormatOptions
    {
        private ForgeTypeId unit;
        public FormatOptions(ForgeTypeId unitTypeId) { unit = unitTypeId; }
        public FormatOptions(ForgeTypeId unitTypeId, double accuracy) { unit = unitTypeId; Accuracy = accuracy; }
        public double Accuracy { get; set; } = 1.0 / 256.0;
        public ForgeTypeId GetUnitTypeId() => unit;
    }

    /// <summary>A document's display units: one FormatOptions per spec, from the unit system.</summary>
    public class Units
    {
        private Dictionary<ForgeTypeId, FormatOptions> options = new Dictionary<ForgeTypeId, FormatOptions>();
        public Units(UnitSystem unitSystem)
        {
            bool metric = unitSystem == UnitSystem.Metric;
            options[SpecTypeId.Length] = new FormatOptions(metric ? UnitTypeId.Millimeters : UnitTypeId.Feet, metric ? 1.0 : 1.0 / 256.0);
            options[SpecTypeId.Angle] = new FormatOptions(UnitTypeId.Degrees, 0.01);
        }
        /// <summary>
        /// Any spec other than length and angle gives a new General format here, unlike Revit,
        /// which throws for a spec that is not measurable and otherwise gives the document's own
        /// options.
        /// </summary>
        public FormatOptions GetFormatOptions(ForgeTypeId specTypeId) =>
            options.TryGetValue(specTypeId, out var fo) ? fo : new FormatOptions(UnitTypeId.General);
        internal Units Copy() { var copy = (Units)MemberwiseClone(); copy.options = new Dictionary<ForgeTypeId, FormatOptions>(options); return copy; }
        public void SetFormatOptions(ForgeTypeId specTypeId, FormatOptions formatOptions) { options[specTypeId] = formatOptions; }
    }

    public static class UnitFormatUtils
    {
        /// <summary>Formats an internal-unit value in the display unit of its spec, rounded to the format's accuracy.</summary>
        public static string Format(Units units, ForgeTypeId specTypeId, double value, bool forEditing) =>
            Format(units, specTypeId, value, forEditing, null);
        /// <summary>
        /// The options and forEditing are ignored, and the result is a bare invariant-culture
        /// number with no unit symbol, unlike Revit, which adds symbols and writes feet as feet and
        /// inches.
        /// </summary>
        public static string Format(Units units, ForgeTypeId specTypeId, double value, bool forEditing, FormatValueOptions options)
        {
            var fo = units.GetFormatOptions(specTypeId);
            var unit = fo.GetUnitTypeId();
            var v = UnitUtils.IsUnit(unit) ? UnitUtils.ConvertFromInternalUnits(value, unit) : value;
            if (fo.Accuracy > 0) v = Math.Round(v / fo.Accuracy) * fo.Accuracy;
            return v.ToString("0.######", CultureInfo.InvariantCulture);
        }

        /// <summary>Parses a number in the display unit of the spec and gives it in internal units.</summary>
        public static bool TryParse(Units units, ForgeTypeId specTypeId, string stringToParse, out double value)
        {
            value = 0;
            // Only a plain number is accepted here, unlike Revit, which also parses unit symbols
            // such as feet-and-inch marks.
            if (!double.TryParse((stringToParse ?? "").Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out var v)) return false;
            var unit = units.GetFormatOptions(specTypeId).GetUnitTypeId();
            value = UnitUtils.IsUnit(unit) ? UnitUtils.ConvertToInternalUnits(v, unit) : v;
            return true;
        }
        public static bool TryParse(Units units, ForgeTypeId specTypeId, string stringToParse, out double value, out string message)
        {
            message = "";
            var ok = TryParse(units, specTypeId, stringToParse, out value);
            if (!ok) message = "The value is not a number.";
            return ok;
        }
    }

    public class FormatValueOptions { }

    public static class LabelUtils
    {
        /// <summary>
        /// This stub gives the group's TypeId string, unlike Revit, which gives its user-visible
        /// label.
        /// </summary>
        public static string GetLabelForGroup(ForgeTypeId groupTypeId) => groupTypeId?.TypeId ?? "";
        /// <summary>
        /// The enum member's name is given here, unlike Revit, which gives the parameter's display
        /// label.
        /// </summary>
        public static string GetLabelFor(BuiltInParameter parameter) => parameter.ToString();
        public static string GetLabelFor(BuiltInCategory category) => category.ToString();
    }
}
