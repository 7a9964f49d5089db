using System;
using System.Linq;
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.DataIsolation.DTOs;

namespace GarbeRen.DataIsolation.Fields;

/// <summary>
/// Names one field of a schema, as a DTO for IEntityDao.Get or as the Revit field itself.
/// </summary>
public static class FieldFactory
{
	/// <summary>
	/// The schema's field of that name, pointing back to the schema it was asked from.
	/// </summary>
	public static FieldDto CreateField(SchemaDto schema, string fieldName)
	{
		if (schema == null) throw new ArgumentNullException(nameof(schema));
		var field = schema.Fields.FirstOrDefault(f => f.Name == fieldName)
			?? throw new ArgumentException($"Schema '{schema.Name}' has no field named '{fieldName}'.", nameof(fieldName));
		return new FieldDto
		{
			Name = field.Name,
			FieldType = field.FieldType,
			Schema = schema,
			ContainerType = field.ContainerType,
			SpecTypeId = field.SpecTypeId,
			SubSchemaGUID = field.SubSchemaGUID
		};
	}

	/// <summary>
	/// The Revit field of the session's schema (built from the DTO if missing); null when the
	/// schema has no field of that name.
	/// </summary>
	public static Field GetFieldRevit(SchemaDto schema, string fieldName)
	{
		return RevitSchemas.GetOrCreate(schema).GetField(fieldName);
	}
}
