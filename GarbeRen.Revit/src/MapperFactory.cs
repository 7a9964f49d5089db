/*
 * Static factory methods that map Revit extensible-storage types (Schema, Field, ForgeTypeId) and
 * two model types to their DTOs. Each method returns a new mapper instance.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit;

/// <summary>
/// No mapper is cached, so each call gives the caller a separate instance.
/// </summary>
public class MapperFactory
{
    public static IMapper<Schema, SchemaDto> GetSchemaMapper()
    {
        return new SchemaMapper();
    }

    public static IMapper<Field, FieldDto> GetFieldMapper()
    {
        return new FieldMapper();
    }

    public static IMapper<ForgeTypeId, ForgeTypeIdDto> GetForgeTypeIdMapper()
    {
        return new ForgeTypeIdMapper();
    }

    public static IMapper<SolveLog, SolveLogRevitDto> GetSolveLogMapper()
    {
        return new SolveLogMapper();
    }

    public static IMapper<RevitSolveRoutine, RevitSolveRoutineDto> GetRevitSolveRoutineMapper()
    {
        return new RevitSolveRoutineMapper();
    }
}
