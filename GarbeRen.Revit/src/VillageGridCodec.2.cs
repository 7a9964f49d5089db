/*
 * Converts grid settings and quadrant layouts to and from delimited text. Settings are written as
 * three round-trip doubles joined by '|' with a trailing empty field. Quadrants are written as
 * ';'-separated records. Each record's '|' fields hold the position, centre, occupancy, stack
 * direction and placement count, followed by one '~'-joined entry per placement. Decoding runs in
 * reverse: DecodeQuadrants splits the records, DecodeQuadrantRecord parses each header, and
 * DecodePlacements reads the entries after the count. Placement text fields are percent-escaped so
 * that the delimiter characters cannot appear in them unescaped.
 */
using System;
using System.Collections.Generic;
using System.Globalization;

namespace GarbeRen.Revit;

public struct GridSettingsValues
{
    public GridSettingsValues(double xOffset, double yOffset, double gap)
    {
        OffsetX = xOffset;
        OffsetY = yOffset;
        Gap = gap;
    }

    public double OffsetX { get; }
    public double OffsetY { get; }
    public double Gap { get; }
}

public class QuadrantRecord
{
    public QuadrantRecord()
    {
        // A decoded record keeps this Down default when its text has no stack-direction field.
        StackDirection = ChildStackDirection.Down;
        Placements = new List<PlacementRecord>();
    }

    public QuadrantPosition Position { get; set; }
    public double CentreX { get; set; }
    public double CentreY { get; set; }
    public bool IsOccupied { get; set; }
    public ChildStackDirection StackDirection { get; set; }
    public List<PlacementRecord> Placements { get; set; }
}

public class PlacementRecord
{
    public PlacementRecord()
    {
        RuleCode = string.Empty;
        DisplayName = string.Empty;
    }

    public string RuleCode { get; set; }
    public string DisplayName { get; set; }
    public double CentreX { get; set; }
    public double CentreY { get; set; }
    public long ScopeBoxId { get; set; }
    /// <summary>
    /// Index is never encoded; decoding sets it to the entry's slot after the count field.
    /// </summary>
    public int Index { get; set; }
}

public static class VillageGridCodec
{
    /// <summary>
    /// The delimiters nest: ';' separates quadrants, '|' separates a quadrant's fields, and '~'
    /// separates one placement's fields.
    /// </summary>
    const char Separator = '|';
    const char RecordSeparator = ';';
    const char PlacementSeparator = '~';

    // Placement-field escapes. %25 first on encode, last on decode so round-trips
    // are unambiguous regardless of which delimiters the value contains.
    const char PercentDelimiter = '%';
    const char TildeDelimiter = '~';
    const char PipeDelimiter = '|';
    const char SemicolonDelimiter = ';';
    const string EncodedPercent = "%25";
    const string EncodedTilde = "%7E";
    const string EncodedPipe = "%7C";
    const string EncodedSemicolon = "%3B";

    /// <summary>
    /// The "R" format with the invariant culture gives locale-independent text that parses back to
    /// the same double. The empty fourth element makes the output end in '|', so 1.5, -2, 0.25
    /// becomes "1.5|-2|0.25|".
    /// </summary>
    public static string EncodeSettings(double xOffset, double yOffset, double gap)
    {
        Logger.LogDebug($"{nameof(VillageGridCodec)}.{nameof(EncodeSettings)}");
        return string.Join(Separator, new[]
        {
            xOffset.ToString("R", CultureInfo.InvariantCulture),
            yOffset.ToString("R", CultureInfo.InvariantCulture),
            gap.ToString("R", CultureInfo.InvariantCulture),
            ""
        });
    }

    public static bool TryDecodeSettings(string data, ref GridSettingsValues result)
    {
        Logger.LogDebug($"{nameof(VillageGridCodec)}.{nameof(TryDecodeSettings)}");
        // The result is reset before any check, so every failed decode leaves (0, 0, 0).
        result = new GridSettingsValues(0, 0, 0);
        if (string.IsNullOrEmpty(data))
            return false;
        var parts = data.Split(Separator);
        // At least four parts are required, which matches the trailing empty field that
        // EncodeSettings writes. "1|2|3" therefore fails, and any parts after the fourth are
        // ignored.
        if (parts.Length < 4)
            return false;
        // AllowThousands with the invariant culture accepts ',' group separators, so "1,000.5"
        // parses as 1000.5.
        if (!double.TryParse(parts[0], NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out double xOffset) ||
            !double.TryParse(parts[1], NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out double yOffset) ||
            !double.TryParse(parts[2], NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out double gap))
            return false;
        result = new GridSettingsValues(xOffset, yOffset, gap);
        return true;
    }

    public static string EncodeQuadrants(IReadOnlyList<QuadrantRecord> quadrants)
    {
        Logger.LogDebug($"{nameof(VillageGridCodec)}.{nameof(EncodeQuadrants)}");
        var records = new List<string>();
        // A null list encodes as an empty string.
        if (quadrants is not null)
        {
            foreach (var quad in quadrants)
            {
                var placementRecords = new List<string>();
                foreach (var placement in quad.Placements)
                {
                    // Only the two text fields are escaped; the numbers cannot contain any
                    // delimiter.
                    placementRecords.Add(string.Join(PlacementSeparator, new[]
                    {
                        EncodeField(placement.RuleCode),
                        EncodeField(placement.DisplayName),
                        placement.CentreX.ToString("R", CultureInfo.InvariantCulture),
                        placement.CentreY.ToString("R", CultureInfo.InvariantCulture),
                        placement.ScopeBoxId.ToString()
                    }));
                }
                var quadParts = new List<string>();
                // Enums are written by name and the bool as "True" or "False", which Enum.Parse
                // and bool.Parse read back.
                quadParts.Add(quad.Position.ToString());
                quadParts.Add(quad.CentreX.ToString("R", CultureInfo.InvariantCulture));
                quadParts.Add(quad.CentreY.ToString("R", CultureInfo.InvariantCulture));
                quadParts.Add(quad.IsOccupied.ToString());
                quadParts.Add(quad.StackDirection.ToString());
                // The count comes before the entries so the decoder knows how many fields follow.
                // Example record: "UpperRight|10|5|True|Down|1|R1~Name~10~5~123".
                quadParts.Add(quad.Placements.Count.ToString());
                quadParts.AddRange(placementRecords);
                records.Add(string.Join(Separator, quadParts));
            }
        }
        return string.Join(RecordSeparator, records);
    }

    public static List<QuadrantRecord> DecodeQuadrants(string data)
    {
        Logger.LogDebug($"{nameof(VillageGridCodec)}.{nameof(DecodeQuadrants)}");
        var quadrants = new List<QuadrantRecord>();
        if (string.IsNullOrEmpty(data))
            return quadrants;
        // Each record is decoded on its own; blank or short records are dropped rather than
        // failing the whole list.
        var records = data.Split(RecordSeparator);
        for (int i = 0; i < records.Length; i++)
        {
            var rec = records[i];
            var decodedQuadrant = DecodeQuadrantRecord(rec);
            if (decodedQuadrant is not null)
                quadrants.Add(decodedQuadrant);
        }
        return quadrants;
    }

    private static QuadrantRecord DecodeQuadrantRecord(string rec)
    {
        Logger.LogDebug($"{nameof(VillageGridCodec)}.{nameof(DecodeQuadrantRecord)}");
        // Whitespace-only records, such as the empty text after a trailing ';', yield null and are
        // skipped.
        if (string.IsNullOrWhiteSpace(rec))
            return null;
        var parts = rec.Split(Separator);
        // Five fields is the minimum: the four header fields plus either the direction or the
        // count.
        if (parts.Length < 5)
            return null;
        var record = new QuadrantRecord();
        // Enum.Parse, double.Parse and bool.Parse throw on malformed fields, and those exceptions
        // propagate out of DecodeQuadrants.
        record.Position = (QuadrantPosition)Enum.Parse(typeof(QuadrantPosition), parts[0]);
        record.CentreX = double.Parse(parts[1], CultureInfo.InvariantCulture);
        record.CentreY = double.Parse(parts[2], CultureInfo.InvariantCulture);
        record.IsOccupied = bool.Parse(parts[3]);
        // The fifth field is either the stack direction or, for records without one, the placement
        // count. An integer there is taken as the count.
        int countIdx = 4;
        if (!int.TryParse(parts[4], out _))
        {
            var stackDir = ChildStackDirection.Down;
            // If parsing fails, Enum.TryParse sets stackDir to the enum's zero value, not to the
            // Down assigned above.
            Enum.TryParse(parts[4], out stackDir);
            record.StackDirection = stackDir;
            countIdx = 5;
        }
        // A record that has a direction but no count has only five parts, so parts[5] throws here.
        int placementCount = int.Parse(parts[countIdx]);
        record.Placements = DecodePlacements(parts, countIdx, placementCount);
        return record;
    }

    /// <summary>
    /// Entries are read from the fields after the count field. Reading stops early if the record
    /// has fewer fields than the count says. Entries with fewer than five '~' parts are skipped but
    /// still use up a slot, so Index values can have gaps.
    /// </summary>
    private static List<PlacementRecord> DecodePlacements(string[] parts, int countIdx, int placementCount)
    {
        Logger.LogDebug($"{nameof(VillageGridCodec)}.{nameof(DecodePlacements)}");
        var placements = new List<PlacementRecord>();
        for (int p = 0; p < placementCount; p++)
        {
            // For example, with a direction field countIdx is 5, so entry 0 is read from parts[6].
            int idx = countIdx + 1 + p;
            if (idx >= parts.Length)
                break;
            var pp = parts[idx].Split(PlacementSeparator);
            if (pp.Length < 5)
                continue;
            var placement = new PlacementRecord();
            placement.RuleCode = DecodeField(pp[0]);
            placement.DisplayName = DecodeField(pp[1]);
            placement.CentreX = double.Parse(pp[2], CultureInfo.InvariantCulture);
            placement.CentreY = double.Parse(pp[3], CultureInfo.InvariantCulture);
            // An unparseable scope box id leaves ScopeBoxId at 0.
            if (long.TryParse(pp[4], out var scopeBoxId))
                placement.ScopeBoxId = scopeBoxId;
            placement.Index = p;
            placements.Add(placement);
        }
        return placements;
    }

    private static string EncodeField(string value)
    {
        Logger.LogDebug($"{nameof(VillageGridCodec)}.{nameof(EncodeField)}");
        if (string.IsNullOrEmpty(value))
            return value;
        // '%' is escaped first so the '%' in later escapes is not escaped again; "a%7Eb|c" becomes
        // "a%257Eb%7Cc".
        return value.Replace("%", EncodedPercent)
            .Replace("~", EncodedTilde)
            .Replace("|", EncodedPipe)
            .Replace(";", EncodedSemicolon);
    }

    private static string DecodeField(string value)
    {
        Logger.LogDebug($"{nameof(VillageGridCodec)}.{nameof(DecodeField)}");
        if (string.IsNullOrEmpty(value))
            return value;
        // "%25" is undone last so that "%257E" becomes the literal "%7E" rather than "~". This
        // traces "a%257Eb%7Cc" back to "a%7Eb|c".
        return value.Replace(EncodedSemicolon, ";")
            .Replace(EncodedPipe, "|")
            .Replace(EncodedTilde, "~")
            .Replace(EncodedPercent, "%");
    }
}
