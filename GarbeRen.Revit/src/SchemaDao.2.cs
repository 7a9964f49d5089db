/*
 * Holds a schema DTO and answers field lookups by mapping it to the domain schema, asking that
 * schema for the field, then mapping the field back to a DTO.
 */
using Autodesk.Revit.DB.ExtensibleStorage;

using GarbeRen.Common.Attributes;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;

namespace GarbeRen.Revit;

public class SchemaDao : ISchema
{
    private readonly SchemaDto schema;

    /// <summary>
    /// Retrieves a field by its name.
    /// </summary>
    /// <param name="fieldName"></param>
    /// <returns></returns>
    public FieldDto GetField(string fieldName)
    {
        // The stored DTO is mapped again on every call; nothing is cached between lookups.
        var schemaDomain = SchemaProvider.schemaMapper.MapToDomain(schema);
        var fieldDomain = schemaDomain.GetField(fieldName);
        var fieldDto = MapperFactory.GetFieldMapper().MapToDto(fieldDomain);
        return fieldDto;
    }

    // *******************************
    // * CONSTRUCTORS
    // *******************************

    public SchemaDao(SchemaDto schema)
    {
        this.schema = schema;
    }
}
