/*
 * Wraps a schema DTO and looks up fields by converting it to a Revit schema on each call, then
 * mapping the found field back to a DTO.
 */
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;

namespace GarbeRen.Revit
{
    public class SchemaDao : ISchema
    {
        private readonly SchemaDto schema;
        public FieldDto GetField(string fieldName)
        {
            var schema = SchemaProvider.schemaMapper.MapToDomain(this.schema);
            Field field = schema.GetField(fieldName);
            return MapperFactory.GetFieldMapper().MapToDto(field);
        }
        public SchemaDao(SchemaDto schema)
        { 
            this.schema = schema;
        }
    }
}
