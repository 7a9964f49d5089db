/*
 * Stores village grid settings and quadrant placements as encoded strings on the document's
 * ProjectInformation element, and adapts the grid math to Revit XYZ points. Each load reads the
 * entity for one schema, decodes its string field through VillageGridCodec and maps the records
 * onto model objects. Each save maps the other way, removes any existing entity for that schema
 * and writes a fresh one. Loads log failures and return defaults or whatever was built so far,
 * while saves log and rethrow. The coordinate helpers pass only X and Y to VillageGridMath and
 * keep Z from the origin point.
 */
using System.Collections.Generic;
using Autodesk.Revit.DB;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.EntityDao;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Logging;

namespace GarbeRen.Revit;

/// <summary>
/// High-level operations for Village Grid settings, quadrant placements, and coordinate math.
/// </summary>
internal static class VillageGridManager
{
    /// <summary>
    /// Field names inside the two schemas. The load methods read the same names as string literals,
    /// so a renamed field must change in both places or loads stop finding the data.
    /// </summary>
    private const string FieldQuadrantData = "QuadrantData";
    private const string FieldGridSettings = "GridSettings";

    // ========================================================================
    // Grid settings (stored on ProjectInformation element)
    // ========================================================================

    /// <summary>
    /// Reads ProjectInformation for village grid settings.
    /// Falls back to defaults when not present.
    /// </summary>
    internal static VillageGridSettings LoadGridSettings(Document doc)
    {
        Logger.LogDebug($"{nameof(VillageGridManager)}.{nameof(LoadGridSettings)}");

        // Default-constructed settings are what the caller gets when there is no
        // ProjectInformation, no valid entity, a string that won't decode, or an exception.
        VillageGridSettings settings = new VillageGridSettings();

        try
        {
            Element projectInfo = doc.ProjectInformation;
            if (projectInfo is null)
                return settings;

            SchemaDto schema = SchemaProvider.VillageGridSettingsSchema();
            IElementDao dao = ElementDaoFactory.Create(projectInfo);
            IEntityDao storedEntity = dao.GetEntity(schema);

            // An invalid entity means nothing has been saved for this schema yet, so the defaults
            // stand.
            if (storedEntity.IsValid())
            {
                string encoded = storedEntity.Get<string>("GridSettings");
                GridSettingsValues decoded = default;
                // TryDecodeSettings fills decoded through ref. Its values are copied only when it
                // returns true, so a malformed string leaves every setting at its default rather
                // than half-applied.
                if (VillageGridCodec.TryDecodeSettings(encoded, ref decoded))
                {
                    settings.QuadrantOffsetX = decoded.OffsetX;
                    settings.QuadrantOffsetY = decoded.OffsetY;
                    settings.Gap             = decoded.Gap;
                }
            }
        }
        catch (System.Exception ex)
        {
            // The exception is logged and swallowed, so a read failure never stops the caller; it
            // just receives default settings.
            Logger.LogWarning($"{nameof(VillageGridManager)}.{nameof(LoadGridSettings)}: {ex.Message}");
        }

        return settings;
    }

    /// <summary>Writes village grid settings to ProjectInformation.</summary>
    internal static void SaveGridSettings(Document doc, VillageGridSettings settings)
    {
        Logger.LogDebug($"{nameof(VillageGridManager)}.{nameof(SaveGridSettings)}");

        try
        {
            Element projectInfo = doc.ProjectInformation;
            if (projectInfo is null)
                return;

            SchemaDto schema = SchemaProvider.VillageGridSettingsSchema();
            IElementDao dao = ElementDaoFactory.Create(projectInfo);

            // Removing the old entity first means the new string replaces the stored one outright
            // instead of being combined with it.
            if (dao.GetEntity(schema).IsValid())
                dao.DeleteEntity(schema);

            string encoded = VillageGridCodec.EncodeSettings(
                settings.QuadrantOffsetX,
                settings.QuadrantOffsetY,
                settings.Gap);

            // The new entity holds only the encoded settings string, so Gap and both offsets
            // round-trip through the codec's format.
            IEntityDao entity = EntityDaoFactory.CreateFromSchema(schema);
            entity.Set<string>(FieldGridSettings, encoded);

            dao.SetEntity(entity);
        }
        catch (System.Exception ex)
        {
            Logger.LogWarning($"{nameof(VillageGridManager)}.{nameof(SaveGridSettings)}: {ex.Message}");
            // Unlike the loads, saves rethrow so the caller sees the failure. If the exception
            // comes after DeleteEntity, the previously stored entity has already been removed.
            throw;
        }
    }

    // ========================================================================
    // Quadrant placements (stored on ProjectInformation element)
    // ========================================================================

    /// <summary>Reads quadrant placements from ProjectInformation.</summary>
    internal static List<VillageQuadrant> LoadQuadrants(Document doc)
    {
        Logger.LogDebug($"{nameof(VillageGridManager)}.{nameof(LoadQuadrants)}");

        // Returned empty when nothing is stored. If decoding succeeds but mapping throws partway,
        // the quadrants added before the exception are still returned.
        List<VillageQuadrant> quadrants = new List<VillageQuadrant>();

        try
        {
            Element projectInfo = doc.ProjectInformation;
            if (projectInfo is null)
                return quadrants;

            SchemaDto schema = SchemaProvider.VillageQuadrantDataSchema();
            IElementDao dao = ElementDaoFactory.Create(projectInfo);
            IEntityDao storedEntity = dao.GetEntity(schema);

            if (storedEntity.IsValid())
            {
                string encoded = storedEntity.Get<string>("QuadrantData");
                // The whole list of quadrants and their nested placements comes from one encoded
                // string.
                List<QuadrantRecord> decoded = VillageGridCodec.DecodeQuadrants(encoded);

                foreach (QuadrantRecord record in decoded)
                {
                    VillageQuadrant quadrant = new VillageQuadrant
                    {
                        Position       = record.Position,
                        CenterX        = record.CentreX,
                        CenterY        = record.CentreY,
                        StackDirection = record.StackDirection,
                        Placements     = new List<QuadrantPlacement>()
                    };

                    foreach (PlacementRecord placementRecord in record.Placements)
                    {
                        // Placements map field for field. ScopeBoxId is rebuilt from the stored
                        // number through the ElementId constructor, the reverse of the .Value
                        // written by SaveQuadrants.
                        QuadrantPlacement placement = new QuadrantPlacement
                        {
                            RuleCode    = placementRecord.RuleCode,
                            DisplayName = placementRecord.DisplayName,
                            CenterX     = placementRecord.CentreX,
                            CenterY     = placementRecord.CentreY,
                            ScopeBoxId  = new ElementId(placementRecord.ScopeBoxId),
                            Index       = placementRecord.Index
                        };
                        quadrant.Placements.Add(placement);
                    }

                    quadrants.Add(quadrant);
                }
            }
        }
        catch (System.Exception ex)
        {
            Logger.LogWarning($"{nameof(VillageGridManager)}.{nameof(LoadQuadrants)}: {ex.Message}");
        }

        // The count is logged on every path, including after a caught exception, so zero can mean
        // either no data or a failed read.
        Logger.LogInfo($"{nameof(VillageGridManager)}.{nameof(LoadQuadrants)}: loaded {quadrants.Count} quadrant(s)");
        return quadrants;
    }

    /// <summary>Writes quadrant placements to ProjectInformation.</summary>
    internal static void SaveQuadrants(Document doc, List<VillageQuadrant> quadrants)
    {
        Logger.LogDebug($"{nameof(VillageGridManager)}.{nameof(SaveQuadrants)}");

        try
        {
            Element projectInfo = doc.ProjectInformation;
            if (projectInfo is null)
                return;

            SchemaDto schema = SchemaProvider.VillageQuadrantDataSchema();
            IElementDao dao = ElementDaoFactory.Create(projectInfo);

            if (dao.GetEntity(schema).IsValid())
                dao.DeleteEntity(schema);

            // The capacity matches the input count. A null list throws here, after any old entity
            // has been deleted, and the catch then rethrows.
            List<QuadrantRecord> records = new List<QuadrantRecord>(quadrants.Count);
            foreach (VillageQuadrant quadrant in quadrants)
            {
                // Placements is not assigned in this initializer, so adding to it below depends on
                // QuadrantRecord creating that list itself.
                QuadrantRecord record = new QuadrantRecord
                {
                    Position       = quadrant.Position,
                    CentreX        = quadrant.CenterX,
                    CentreY        = quadrant.CenterY,
                    IsOccupied     = quadrant.IsOccupied,
                    StackDirection = quadrant.StackDirection
                };

                foreach (QuadrantPlacement placement in quadrant.Placements)
                {
                    PlacementRecord placementRecord = new PlacementRecord
                    {
                        RuleCode    = placement.RuleCode,
                        DisplayName = placement.DisplayName,
                        CentreX     = placement.CenterX,
                        CentreY     = placement.CenterY,
                        ScopeBoxId  = placement.ScopeBoxId.Value,
                        Index       = placement.Index
                    };
                    record.Placements.Add(placementRecord);
                }

                records.Add(record);
            }

            // Every quadrant is serialised into a single string, which becomes the entity's only
            // stored field.
            string encoded = VillageGridCodec.EncodeQuadrants(records);

            IEntityDao entity = EntityDaoFactory.CreateFromSchema(schema);
            entity.Set<string>(FieldQuadrantData, encoded);
            dao.SetEntity(entity);

            Logger.LogInfo($"{nameof(VillageGridManager)}.{nameof(SaveQuadrants)}: saved {quadrants.Count} quadrant(s)");
        }
        catch (System.Exception ex)
        {
            Logger.LogWarning($"{nameof(VillageGridManager)}.{nameof(SaveQuadrants)}: {ex.Message}");
            throw;
        }
    }

    // ========================================================================
    // Coordinate helpers
    // ========================================================================

    /// <summary>
    /// Returns the centre for a quadrant position.
    /// </summary>
    internal static XYZ ComputeQuadrantCentre(VillageGridSettings settings, XYZ xyzToOrigin, QuadrantPosition position)
    {
        // Only the X and Y offsets and the origin's X and Y go to the math; Gap is not used here.
        Point2D result = VillageGridMath.ComputeQuadrantCentre(
            settings.QuadrantOffsetX,
            settings.QuadrantOffsetY,
            xyzToOrigin.X,
            xyzToOrigin.Y,
            position);

        // Z is taken from the origin point so the centre lies at the origin's elevation.
        return new XYZ(result.X, result.Y, xyzToOrigin.Z);
    }

    /// <summary>
    /// Creates the full set of quadrant records, preserving any placements that already exist.
    /// </summary>
    internal static List<VillageQuadrant> BuildAllQuadrants(
        VillageGridSettings settings, XYZ xyzToOrigin, List<VillageQuadrant> existingQuadrants)
    {
        Logger.LogDebug($"{nameof(VillageGridManager)}.{nameof(BuildAllQuadrants)}");

        // The origin's Z is not passed on, so the quadrants this returns carry only the planar
        // coordinates worked out by VillageGridMath.
        return VillageGridMath.BuildAllQuadrants(
            settings.QuadrantOffsetX,
            settings.QuadrantOffsetY,
            xyzToOrigin.X,
            xyzToOrigin.Y,
            existingQuadrants);
    }
}
