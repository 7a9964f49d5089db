/*
 * Turns village grid settings and quadrant layouts into delimited strings and back again. Settings
 * are three round-trip doubles joined by '|' with a trailing empty field. Quadrants are
 * ';'-separated records whose '|' fields end with a placement count followed by '~'-joined
 * placements. Text fields go through EncodeField before joining and DecodeField after splitting,
 * so user text containing any delimiter survives. Decoding also accepts an older record layout
 * that has no stack direction. The record classes at the end are the mutable carriers the quadrant
 * methods fill and read, while GridSettingsValues is a read-only result.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using GarbeRen.Common;
using GarbeRen.Logging;

namespace GarbeRen.Revit;
public sealed class VillageGridCodec
{
    /// <summary>
    /// The separators and delimiters share the same characters; the Encoded strings are
    /// percent-escapes of those four characters and are applied only to text fields.
    /// </summary>
    private const char Separator = '|';
    private const char RecordSeparator = ';';
    private const char PlacementSeparator = '~';
    private const char PercentDelimiter = '%';
    private const char TildeDelimiter = '~';
    private const char PipeDelimiter = '|';
    private const char SemicolonDelimiter = ';';
    private const string EncodedPercent = "%25";
    private const string EncodedTilde = "%7E";
    private const string EncodedPipe = "%7C";
    private const string EncodedSemicolon = "%3B";

    /// <summary>
    /// Numbers use the "R" round-trip format with the invariant culture, so decoding gets back the
    /// same doubles whatever the machine's locale.
    /// </summary>
    public static string EncodeSettings(double xOffset, double yOffset, double gap)
    {
        Logger.LogDebug($"{nameof(VillageGridCodec)}.{nameof(EncodeSettings)}");

        // The trailing empty string adds a fourth field: 1.5, 2 and 0.25 become "1.5|2|0.25|",
        // which splits back into four parts and so passes the length check in TryDecodeSettings.
        return string.Join("|", new[]
        {
            xOffset.ToString("R", CultureInfo.InvariantCulture),
            yOffset.ToString("R", CultureInfo.InvariantCulture),
            gap.ToString("R", CultureInfo.InvariantCulture),
            ""
        });
    }

    /// <summary>
    /// The caller's value is overwritten with zeros first, so every false return (null, empty,
    /// fewer than four fields or an unparsable number) leaves it all zero.
    /// </summary>
    public static bool TryDecodeSettings(string data, ref GridSettingsValues result)
    {
        Logger.LogDebug($"{nameof(VillageGridCodec)}.{nameof(TryDecodeSettings)}");

        result = new GridSettingsValues(0, 0, 0);
        if (string.IsNullOrEmpty(data))
            return false;

        string[] fields = data.Split(Separator);

        // Only the first three fields are read; a fourth or later field may hold anything.
        if (fields.Length < 4)
            return false;

        // A malformed number returns false and leaves the reset value in place.
        var styles = NumberStyles.Float | NumberStyles.AllowThousands;
        if (!double.TryParse(fields[0], styles, CultureInfo.InvariantCulture, out double xOffset) || !double.TryParse(fields[1], styles, CultureInfo.InvariantCulture, out double yOffset) || !double.TryParse(fields[2], styles, CultureInfo.InvariantCulture, out double gap))
            return false;

        result = new GridSettingsValues(xOffset, yOffset, gap);

        return true;
    }

    /// <summary>
    /// A null list yields an empty string. Each quadrant becomes
    /// Position|CentreX|CentreY|IsOccupied|StackDirection|Count, followed by one field per
    /// placement, and DecodePlacements relies on the count matching those trailing fields.
    /// </summary>
    public static string EncodeQuadrants(IReadOnlyList<QuadrantRecord> quadrants)
    {
        Logger.LogDebug($"{nameof(VillageGridCodec)}.{nameof(EncodeQuadrants)}");

        var records = new List<string>();
        if (quadrants != null)
            foreach (var q in quadrants)
            {
                var placeParts = new List<string>();
                // Only RuleCode and DisplayName are escaped, because the numeric fields never
                // contain a delimiter; a null text field joins as empty, so each placement still
                // has five '~' parts.
                foreach (var p in q.Placements)
                    placeParts.Add(string.Join("~", new[]
                    {
                        EncodeField(p.RuleCode),
                        EncodeField(p.DisplayName),
                        p.CentreX.ToString("R", CultureInfo.InvariantCulture),
                        p.CentreY.ToString("R", CultureInfo.InvariantCulture),
                        p.ScopeBoxId.ToString()
                    }));

                var qParts = new List<string>();
                qParts.Add(q.Position.ToString());
                qParts.Add(q.CentreX.ToString("R", CultureInfo.InvariantCulture));
                qParts.Add(q.CentreY.ToString("R", CultureInfo.InvariantCulture));
                // Enum and bool values are written with ToString (for example "True"), which the
                // decoder reads back with Enum.Parse and bool.Parse.
                qParts.Add(q.IsOccupied.ToString());
                qParts.Add(q.StackDirection.ToString());
                qParts.Add(q.Placements.Count.ToString());
                qParts.AddRange(placeParts);
                records.Add(string.Join<string>("|", qParts));
            }

        return string.Join<string>(";", records);
    }

    /// <summary>
    /// Empty records, such as the one after a trailing ';', are dropped. A record whose numbers,
    /// enum names or booleans fail to parse throws out of this method instead of being skipped.
    /// </summary>
    public static List<QuadrantRecord> DecodeQuadrants(string data)
    {
        Logger.LogDebug($"{nameof(VillageGridCodec)}.{nameof(DecodeQuadrants)}");

        var list = new List<QuadrantRecord>();
        if (string.IsNullOrEmpty(data))
            return list;

        string[] records = data.Split(RecordSeparator);
        for (int i = 0, loopTo = records.Length - 1; i <= loopTo; i++)
        {
            string rec = records[i];
            var decoded = DecodeQuadrantRecord(rec);
            if (decoded != null)
                list.Add(decoded);
        }

        return list;
    }

    private static QuadrantRecord DecodeQuadrantRecord(string rec)
    {
        Logger.LogDebug($"{nameof(VillageGridCodec)}.{nameof(DecodeQuadrantRecord)}");

        if (string.IsNullOrWhiteSpace(rec))
            return null;

        string[] parts = rec.Split(Separator);
        // With fewer than five parts even the legacy layout's count is missing, so the record is
        // ignored.
        if (parts.Length < 5)
            return null;

        var q = new QuadrantRecord();
        q.Position = (QuadrantPosition)Enum.Parse(typeof(QuadrantPosition), parts[0]);
        q.CentreX = double.Parse(parts[1], CultureInfo.InvariantCulture);
        q.CentreY = double.Parse(parts[2], CultureInfo.InvariantCulture);
        q.IsOccupied = bool.Parse(parts[3]);
        // countIdx starts at the legacy position, and a non-integer in part 4 shifts it to 5.
        // Example: "UpperLeft|1|2|True|Down|0" reads its count from part 5, while
        // "UpperLeft|1|2|True|0" reads it from part 4 and keeps the constructor's Down.
        int countIdx = 4;

        // Store format: [4]=StackDirection, [5]=Count, [6+]=Placements.
        // Legacy format (no StackDirection): [4]=Count, [5+]=Placements.
        if (!int.TryParse(parts[4], out _))
        {
            // Not an integer — it's the StackDirection enum. Parse it, shift Count to [5].
            var dir = ChildStackDirection.Down;
            Enum.TryParse(parts[4], out dir);
            q.StackDirection = dir;
            countIdx = 5;
        }

        // A count that is not an integer makes int.Parse throw.
        int placementCount = int.Parse(parts[countIdx]);
        q.Placements = DecodePlacements(parts, countIdx, placementCount);

        return q;
    }

    /// <summary>
    /// Reads up to placementCount fields after countIdx. A zero or negative count gives an empty
    /// list, and a count larger than the fields present stops at the last field.
    /// </summary>
    private static List<PlacementRecord> DecodePlacements(string[] parts, int countIdx, int placementCount)
    {
        Logger.LogDebug($"{nameof(VillageGridCodec)}.{nameof(DecodePlacements)}");

        var placements = new List<PlacementRecord>();
        int last = placementCount - 1;
        for (int p = 0; p <= last; p++)
        {
            // Placements sit right after the count: with countIdx 5, placements 0 and 1 are parts
            // 6 and 7.
            int idx = countIdx + 1 + p;
            if (idx >= parts.Length)
                break;

            string[] fields = parts[idx].Split(PlacementSeparator);
            // A placement with fewer than five '~' parts is skipped, but p still advances, so
            // later placements keep their slot number and Index values can have gaps.
            if (fields.Length < 5)
                continue;

            var rec = new PlacementRecord();
            rec.RuleCode = DecodeField(fields[0]);
            rec.DisplayName = DecodeField(fields[1]);
            rec.CentreX = double.Parse(fields[2], CultureInfo.InvariantCulture);
            rec.CentreY = double.Parse(fields[3], CultureInfo.InvariantCulture);
            // An unparsable box id leaves ScopeBoxId at zero instead of rejecting the placement.
            if (long.TryParse(fields[4], out long boxId))
                rec.ScopeBoxId = boxId;

            // Index is the slot in the encoded order, not the position in the returned list.
            rec.Index = p;
            placements.Add(rec);
        }

        return placements;
    }

    /// <summary>
    /// Example: "A|B%" becomes "A%7CB%25"; had '|' been escaped first, its "%7C" would then have
    /// turned into "%257C".
    /// </summary>
    private static string EncodeField(string value)
    {
        Logger.LogDebug($"{nameof(VillageGridCodec)}.{nameof(EncodeField)}");

        // Null and empty values come back unchanged; a null then joins as an empty field and
        // decodes as an empty string.
        if (string.IsNullOrEmpty(value))
            return value;

        // Escape each delimiter BEFORE the structural separators are
        // applied. '%' is escaped first so the replacement sequences
        // (which contain '%') aren't themselves double-encoded.
        return value.Replace(PercentDelimiter.ToString(), EncodedPercent).Replace(TildeDelimiter.ToString(), EncodedTilde).Replace(PipeDelimiter.ToString(), EncodedPipe).Replace(SemicolonDelimiter.ToString(), EncodedSemicolon);
    }

    /// <summary>
    /// Example: the text "%7C" is stored as "%257C", and because "%25" is restored last it decodes
    /// back to "%7C" instead of '|'.
    /// </summary>
    private static string DecodeField(string value)
    {
        Logger.LogDebug($"{nameof(VillageGridCodec)}.{nameof(DecodeField)}");

        if (string.IsNullOrEmpty(value))
            return value;

        // Reverse order of EncodeField so we never un-escape an
        // intermediate escape char that still needs substitution.
        return value.Replace(EncodedSemicolon, SemicolonDelimiter.ToString()).Replace(EncodedPipe, PipeDelimiter.ToString()).Replace(EncodedTilde, TildeDelimiter.ToString()).Replace(EncodedPercent, PercentDelimiter.ToString());
    }
}

/// <summary>
/// Read-only result of TryDecodeSettings; only the constructor sets the fields.
/// </summary>
public struct GridSettingsValues
{
    private double _OffsetX;

    private double _OffsetY;

    private double _Gap;

    public double OffsetX
    {
        get
        {
            return _OffsetX;
        }
    }

    public double OffsetY
    {
        get
        {
            return _OffsetY;
        }
    }

    public double Gap
    {
        get
        {
            return _Gap;
        }
    }

    public GridSettingsValues(double xOffset, double yOffset, double gap)
    {
        _OffsetX = xOffset;
        _OffsetY = yOffset;
        _Gap = gap;
    }
}

/// <summary>
/// Mutable carrier that DecodeQuadrantRecord fills and EncodeQuadrants reads.
/// </summary>
public class QuadrantRecord
{
    private QuadrantPosition _Position;

    private double _CentreX;

    private double _CentreY;

    private bool _IsOccupied;

    private ChildStackDirection _StackDirection;

    private List<PlacementRecord> _Placements;

    /// <summary>
    /// The empty list lets EncodeQuadrants read Placements.Count without a null check. Down stays
    /// in place for legacy records, which carry no stack direction.
    /// </summary>
    public QuadrantRecord()
    {
        StackDirection = ChildStackDirection.Down;
        Placements = new List<PlacementRecord>();
    }

    public QuadrantPosition Position
    {
        get
        {
            return _Position;
        }

        set
        {
            _Position = value;
        }
    }

    public double CentreX
    {
        get
        {
            return _CentreX;
        }

        set
        {
            _CentreX = value;
        }
    }

    public double CentreY
    {
        get
        {
            return _CentreY;
        }

        set
        {
            _CentreY = value;
        }
    }

    public bool IsOccupied
    {
        get
        {
            return _IsOccupied;
        }

        set
        {
            _IsOccupied = value;
        }
    }

    public ChildStackDirection StackDirection
    {
        get
        {
            return _StackDirection;
        }

        set
        {
            _StackDirection = value;
        }
    }

    public List<PlacementRecord> Placements
    {
        get
        {
            return _Placements;
        }

        set
        {
            _Placements = value;
        }
    }
}

/// <summary>
/// Mutable carrier for one placement, filled by DecodePlacements and written by EncodeQuadrants.
/// </summary>
public class PlacementRecord
{
    private string _RuleCode;

    private string _DisplayName;

    private double _CentreX;

    private double _CentreY;

    private long _ScopeBoxId;

    private int _Index;

    /// <summary>
    /// Text fields start empty rather than null.
    /// </summary>
    public PlacementRecord()
    {
        RuleCode = string.Empty;
        DisplayName = string.Empty;
    }

    public string RuleCode
    {
        get
        {
            return _RuleCode;
        }

        set
        {
            _RuleCode = value;
        }
    }

    public string DisplayName
    {
        get
        {
            return _DisplayName;
        }

        set
        {
            _DisplayName = value;
        }
    }

    public double CentreX
    {
        get
        {
            return _CentreX;
        }

        set
        {
            _CentreX = value;
        }
    }

    public double CentreY
    {
        get
        {
            return _CentreY;
        }

        set
        {
            _CentreY = value;
        }
    }

    public long ScopeBoxId
    {
        get
        {
            return _ScopeBoxId;
        }

        set
        {
            _ScopeBoxId = value;
        }
    }

    public int Index
    {
        get
        {
            return _Index;
        }

        set
        {
            _Index = value;
        }
    }
}
