using System;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.DataIsolation.DTOs;

namespace GarbeRen.DataIsolation;

/// <summary>
/// Finds the session's schema for a SchemaDto by its GUID, and registers one built from the DTO
/// when the session has none.
/// </summary>
internal static class RevitSchemas
{
	internal static Schema Find(SchemaDto dto)
	{
		if (dto == null) throw new ArgumentNullException(nameof(dto));
		return Schema.Lookup(new Guid(dto.Guid));
	}

	/// <summary>
	/// A registered schema is used as it is: the DTO's name, access levels and fields only shape a
	/// new one. FieldDto carries no key type, so a map field cannot be built from it.
	/// </summary>
	internal static Schema GetOrCreate(SchemaDto dto)
	{
		var schema = Find(dto);
		if (schema != null) return schema;

		var builder = new SchemaBuilder(new Guid(dto.Guid));
		builder.SetSchemaName(dto.Name);
		// AccessLevelDto and AccessLevel number Public, Vendor and Application alike.
		builder.SetReadAccessLevel((AccessLevel)dto.ReadAccessLevel);
		builder.SetWriteAccessLevel((AccessLevel)dto.WriteAccessLevel);
		foreach (var field in dto.Fields)
		{
			FieldBuilder fieldBuilder;
			switch ((ContainerType)Enum.Parse(typeof(ContainerType), field.ContainerType))
			{
				case ContainerType.Simple:
					fieldBuilder = builder.AddSimpleField(field.Name, field.FieldType);
					break;
				case ContainerType.Array:
					fieldBuilder = builder.AddArrayField(field.Name, field.FieldType);
					break;
				default:
					throw new NotSupportedException($"Field '{field.Name}' of schema '{dto.Name}' is a map, which a FieldDto cannot describe.");
			}
			if (field.SubSchemaGUID is Guid sub && sub != Guid.Empty) fieldBuilder.SetSubSchemaGUID(sub);
			if (!string.IsNullOrEmpty(field.SpecTypeId)) fieldBuilder.SetSpec(new ForgeTypeId(field.SpecTypeId));
		}
		return builder.Finish();
	}
}
