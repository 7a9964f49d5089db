/*
 * Static methods return a fresh mapper each call, converting Revit extensible-storage schemas and
 * fields, ForgeTypeIds, solve logs and solve routines to their DTO types behind the shared IMapper
 * interface.
 */
using System.Diagnostics.CodeAnalysis;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;

namespace GarbeRen.Revit;

[ExcludeFromCodeCoverage]
public class MapperFactory
{
	public MapperFactory() { }

	/// <summary>
	/// Nothing is cached, so two calls give two separate mapper instances.
	/// </summary>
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

	/// <summary>
	/// Models here resolves to the GarbeRen.Revit.Models namespace, since this file declares
	/// GarbeRen.Revit.
	/// </summary>
	public static IMapper<Models.SolveLog, SolveLogRevitDto> GetSolveLogMapper()
	{
		return new SolveLogMapper();
	}

	public static IMapper<Models.RevitSolveRoutine, RevitSolveRoutineDto> GetRevitSolveRoutineMapper()
	{
		return new RevitSolveRoutineMapper();
	}
}
