/*
 * Stores a village grid layout on the document's ProjectInformation element: three grid settings
 * values, and a list of quadrants with their placements, each kept as one encoded string in its
 * own schema entity. Each Load method resolves its schema, reads the entity's string field and
 * decodes it through VillageGridCodec, falling back to defaults or an empty list when data is
 * missing or an exception occurs. Each Save method deletes any existing entity, encodes the values
 * and writes a new entity, logging and rethrowing failures. The two geometry helpers pass the
 * settings offsets and origin to VillageGridMath, and no state is kept between calls.
 */
using System.Collections.Generic;
using Autodesk.Revit.DB;
using GarbeRen.DataIsolation.DTOs;

namespace GarbeRen.Revit;

/// <summary>
/// Reads and writes <see cref="VillageGridSettings"/> and quadrant tile data
/// via DataIsolation (entity-on-ProjectInformation).
/// </summary>
internal static class VillageGridManager
{
    // ---------------------------------------------------------------
    // Entity field names
    // ---------------------------------------------------------------
    private const string FieldQuadrantData = "QuadrantData";
    /// <summary>
    /// Each schema entity holds exactly one string field: settings use FieldGridSettings, quadrants
    /// use FieldQuadrantData.
    /// </summary>
    private const string FieldGridSettings = "GridSettings";

    // ---------------------------------------------------------------
    // GRID SETTINGS
    // ---------------------------------------------------------------

    /// <summary>
    /// Loads <see cref="VillageGridSettings"/> from the Document's
    /// ProjectInformation element. Returns default values if not yet set.
    /// </summary>
    internal static VillageGridSettings LoadGridSettings(Document doc)
    {
        Logger.LogDebug($"{nameof(VillageGridManager)}.{nameof(LoadGridSettings)}");

        // Built up front so that every early return and the catch block hand back defaults instead
        // of null.
        var settings = new VillageGridSettings();

        try
        {
            var projInfo = doc.ProjectInformation;
            if (projInfo is null) return settings;

            var schema = SchemaProvider.VillageGridSettingsSchema();
            var dataIso = GarbeRen.DataIsolation.ElementDaoFactory.Create(projInfo);
            var entityDao = dataIso.GetEntity(schema);

            // An entity that was never saved, for example in a new project, leaves the defaults in
            // place.
            if (!entityDao.IsValid()) return settings;

            var raw = entityDao.Get<string>(FieldGridSettings);
            // All three values are copied only when decoding succeeds, so a malformed string never
            // yields a mix of stored and default values.
            if (VillageGridCodec.TryDecodeSettings(
                    raw,
                    out var decoded))
            {
                settings.QuadrantOffsetX = decoded.OffsetX;
                settings.QuadrantOffsetY = decoded.OffsetY;
                settings.Gap = decoded.Gap;
            }
        }
        catch (System.Exception ex)
        {
            // Load failures are swallowed, so callers cannot tell a read error from an unset
            // project.
            Logger.LogWarning($"{nameof(VillageGridManager)}.{nameof(LoadGridSettings)}: {ex.Message}");
        }

        return settings;
    }

    /// <summary>
    /// Persists <see cref="VillageGridSettings"/> to the Document's
    /// ProjectInformation element.
    /// </summary>
    internal static void SaveGridSettings(Document doc, VillageGridSettings settings)
    {
        Logger.LogDebug($"{nameof(VillageGridManager)}.{nameof(SaveGridSettings)}");

        try
        {
            var projInfo = doc.ProjectInformation;
            // With no ProjectInformation the call returns silently and nothing is written.
            if (projInfo is null) return;

            var schema = SchemaProvider.VillageGridSettingsSchema();
            var dataIso = GarbeRen.DataIsolation.ElementDaoFactory.Create(projInfo);

            // The old entity is removed before a new one is built, so the stored string is
            // replaced rather than merged. If a later step throws, the old data is already gone.
            if (dataIso.GetEntity(schema).IsValid())
                dataIso.DeleteEntity(schema);

            var encoded = VillageGridCodec.EncodeSettings(
                settings.QuadrantOffsetX,
                settings.QuadrantOffsetY,
                settings.Gap);

            // A fresh DAO is created from the schema instead of reusing the one that was read.
            var entityDao = GarbeRen.DataIsolation.EntityDao.EntityDaoFactory.CreateFromSchema(schema);
            entityDao.Set(FieldGridSettings, encoded);

            dataIso.SetEntity(entityDao);
        }
        catch (System.Exception ex)
        {
            Logger.LogWarning($"{nameof(VillageGridManager)}.{nameof(SaveGridSettings)}: {ex.Message}");
            // Unlike the load path, save errors propagate so the caller can react to a failed
            // write.
            throw;
        }
    }

    // ---------------------------------------------------------------
    // QUADRANT DATA
    // ---------------------------------------------------------------

    /// <summary>
    /// Loads the <see cref="VillageQuadrant"/> records from the Document's
    /// ProjectInformation element. Returns an empty list if none are stored.
    /// </summary>
    internal static List<VillageQuadrant> LoadQuadrants(Document doc)
    {
        Logger.LogDebug($"{nameof(VillageGridManager)}.{nameof(LoadQuadrants)}");

        // An empty list is returned when no entity exists, when decoding fails before any quadrant
        // is added, or when ProjectInformation is null.
        var result = new List<VillageQuadrant>();

        try
        {
            var projInfo = doc.ProjectInformation;
            if (projInfo is null) return result;

            var schema = SchemaProvider.VillageQuadrantDataSchema();
            var dataIso = GarbeRen.DataIsolation.ElementDaoFactory.Create(projInfo);
            var entityDao = dataIso.GetEntity(schema);

            if (!entityDao.IsValid()) return result;

            var raw = entityDao.Get<string>(FieldQuadrantData);
            // DecodeQuadrants returns records directly with no success flag, so malformed data is
            // reported only through an exception caught below.
            var records = VillageGridCodec.DecodeQuadrants(raw);

            foreach (var record in records)
            {
                // The codec records use the Centre spelling while the model uses Center; each
                // field is copied across by hand.
                var q = new VillageQuadrant
                {
                    Position = record.Position,
                    CenterX = record.CentreX,
                    CenterY = record.CentreY,
                    StackDirection = record.StackDirection,
                    Placements = new List<QuadrantPlacement>()
                };

                foreach (var p in record.Placements)
                {
                    q.Placements.Add(new QuadrantPlacement
                    {
                        RuleCode = p.RuleCode,
                        DisplayName = p.DisplayName,
                        CenterX = p.CentreX,
                        CenterY = p.CentreY,
                        ScopeBoxId = new ElementId(p.ScopeBoxId),
                        Index = p.Index
                    });
                }

                // A quadrant is added only after all of its placements are converted. An exception
                // in a later record leaves the earlier quadrants in the result.
                result.Add(q);
            }
        }
        catch (System.Exception ex)
        {
            Logger.LogWarning($"{nameof(VillageGridManager)}.{nameof(LoadQuadrants)}: {ex.Message}");
        }

        // The logged count covers a partial result when an exception cut the loop short.
        Logger.LogInfo($"{nameof(VillageGridManager)}.{nameof(LoadQuadrants)}: loaded {result.Count} quadrant(s)");
        return result;
    }

    /// <summary>
    /// Saves (overwrites) the <paramref name="quadrants"/> list to the
    /// Document's ProjectInformation element.
    /// </summary>
    internal static void SaveQuadrants(Document doc, List<VillageQuadrant> quadrants)
    {
        Logger.LogDebug($"{nameof(VillageGridManager)}.{nameof(SaveQuadrants)}");

        try
        {
            var projInfo = doc.ProjectInformation;
            if (projInfo is null) return;

            var schema = SchemaProvider.VillageQuadrantDataSchema();
            var dataIso = GarbeRen.DataIsolation.ElementDaoFactory.Create(projInfo);

            // Delete existing entity so we always write fresh data.
            if (dataIso.GetEntity(schema).IsValid())
                dataIso.DeleteEntity(schema);

            // Convert Revit model to DTOs.
            var records = new List<QuadrantRecord>(quadrants.Count);
            foreach (var q in quadrants)
            {
                var record = new QuadrantRecord
                {
                    Position = q.Position,
                    CentreX = q.CenterX,
                    CentreY = q.CenterY,
                    IsOccupied = q.IsOccupied,
                    StackDirection = q.StackDirection,
                    Placements = new List<PlacementRecord>()
                };

                foreach (var p in q.Placements)
                {
                    record.Placements.Add(new PlacementRecord
                    {
                        RuleCode = p.RuleCode,
                        DisplayName = p.DisplayName,
                        CentreX = p.CenterX,
                        CentreY = p.CenterY,
                        ScopeBoxId = p.ScopeBoxId.Value,
                        Index = p.Index
                    });
                }

                records.Add(record);
            }

            // The whole list becomes one string. An empty list still writes an entity, which then
            // loads back as zero quadrants.
            var encoded = VillageGridCodec.EncodeQuadrants(records);

            var entityDao = GarbeRen.DataIsolation.EntityDao.EntityDaoFactory.CreateFromSchema(schema);
            entityDao.Set(FieldQuadrantData, encoded);

            dataIso.SetEntity(entityDao);

            // This is logged only after SetEntity returns, so it marks a completed write.
            Logger.LogInfo($"{nameof(VillageGridManager)}.{nameof(SaveQuadrants)}: saved {quadrants.Count} quadrant(s)");
        }
        catch (System.Exception ex)
        {
            Logger.LogWarning($"{nameof(VillageGridManager)}.{nameof(SaveQuadrants)}: {ex.Message}");
            throw;
        }
    }

    // ---------------------------------------------------------------
    // HELPERS
    // ---------------------------------------------------------------

    /// <summary>
    /// Computes the Revit XYZ centre of a quadrant given the settings and the
    /// origin translation.
    /// </summary>
    internal static XYZ ComputeQuadrantCentre(
        VillageGridSettings settings,
        XYZ xyzToOrigin,
        QuadrantPosition position)
    {
        // Only the two offsets and the origin's X and Y feed the calculation. With offsets of 10
        // and 5 and the origin at (100, 200), the returned X and Y come from those four numbers
        // and the position.
        var centre = VillageGridMath.ComputeQuadrantCentre(
            settings.QuadrantOffsetX,
            settings.QuadrantOffsetY,
            xyzToOrigin.X,
            xyzToOrigin.Y,
            position);

        // Z is taken unchanged from the origin, so every quadrant centre lies at the origin's
        // elevation.
        return new XYZ(centre.X, centre.Y, xyzToOrigin.Z);
    }

    /// <summary>
    /// Builds all <see cref="VillageQuadrant"/> shells with geometry computed.
    /// </summary>
    internal static List<VillageQuadrant> BuildAllQuadrants(
        VillageGridSettings settings,
        XYZ xyzToOrigin,
        List<VillageQuadrant> existingQuadrants)
    {
        Logger.LogDebug($"{nameof(VillageGridManager)}.{nameof(BuildAllQuadrants)}");

        // This passes only planar values plus the existing quadrants, so the origin's Z plays no
        // part in the result.
        return VillageGridMath.BuildAllQuadrants(
            settings.QuadrantOffsetX,
            settings.QuadrantOffsetY,
            xyzToOrigin.X,
            xyzToOrigin.Y,
            existingQuadrants);
    }
}
