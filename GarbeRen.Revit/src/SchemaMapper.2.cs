/*
 * Converts Revit extensible storage schemas to DTOs and back. Reading a DTO first asks Revit for a
 * schema already registered under its GUID and returns that one unchanged. Only when none exists
 * does it build a new schema from the DTO's name, access levels and fields with SchemaBuilder.
 * Writing a DTO lists the schema's fields and stores each spec as its TypeId string, the form that
 * MapSpecTypeId compares against when the schema is built again.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using System;
using System.Linq;

namespace GarbeRen.Revit
{
    public class SchemaMapper : IMapper<Schema, SchemaDto>
    {
        public SchemaMapper() { }

        public Schema MapToDomain(SchemaDto dto)
        {
            Logger.LogDebug($"{nameof(SchemaMapper)}.{nameof(MapToDomain)}");
            if (dto == null)
            {
                throw new ArgumentNullException(nameof(dto), "DTO object cannot be null.");
            }

            // When the GUID is already registered, the DTO's name, access levels and fields are
            // ignored, so changed field definitions under an existing GUID are never applied. A
            // malformed GUID string makes the Guid constructor throw FormatException.
            if (Schema.Lookup(new Guid(dto.Guid)) != null)
                return Schema.Lookup(new Guid(dto.Guid));
            
            var builder = new SchemaBuilder(new Guid(dto.Guid));

            builder.SetReadAccessLevel((AccessLevel)dto.ReadAccessLevel);
            builder.SetWriteAccessLevel((AccessLevel)dto.WriteAccessLevel);
            builder.SetSchemaName(dto.Name);
            dto.Fields.ForEach(fieldDto => {
                FieldBuilder fieldBuilder;
                // The container type name is parsed case-sensitively. Simple and Array are
                // supported, Map throws NotImplementedException, and a name matching no member
                // makes Enum.Parse throw.
                switch ((ContainerType)(Enum.Parse(typeof(ContainerType), fieldDto.ContainerType)))
                {
                    case ContainerType.Simple:
                        fieldBuilder = builder.AddSimpleField(fieldDto.Name, fieldDto.FieldType);
                        break;
                    case ContainerType.Array:
                        fieldBuilder = builder.AddArrayField(fieldDto.Name, fieldDto.FieldType);
                        break;
                    default:
                        throw new NotImplementedException();
                }

                if (fieldDto.SubSchemaGUID.HasValue)
                    fieldBuilder.SetSubSchemaGUID(fieldDto.SubSchemaGUID.Value);

                MapSpecTypeId(fieldBuilder, fieldDto);
            });
            return builder.Finish();
        }

        private void MapSpecTypeId(FieldBuilder afb, FieldDto fieldDto)
        {
            Logger.LogDebug($"{nameof(SchemaMapper)}.{nameof(MapSpecTypeId)}");
            // Both sides are lower-cased and compared ordinally, so the match ignores case. An
            // empty spec leaves the field without a spec, and any spec other than length, angle or
            // custom throws. A null SpecTypeId fails at ToLower.
            var specStr = fieldDto.SpecTypeId.ToLower();
            if (string.CompareOrdinal(specStr, SpecTypeId.Length.TypeId.ToLower()) == 0)
                afb.SetSpec(SpecTypeId.Length);
            else if (string.CompareOrdinal(specStr, SpecTypeId.Angle.TypeId.ToLower()) == 0)
                afb.SetSpec(SpecTypeId.Angle);
            else if (string.CompareOrdinal(specStr, SpecTypeId.Custom.TypeId.ToLower()) == 0)
                afb.SetSpec(SpecTypeId.Custom);
            else if (string.CompareOrdinal(specStr, string.Empty) == 0)
                return;
            else
                throw new NotImplementedException();
        }

        public SchemaDto MapToDto(Schema domain)
        {
            Logger.LogDebug($"{nameof(SchemaMapper)}.{nameof(MapToDto)}");
            if (domain == null)
            {
                throw new ArgumentNullException(nameof(domain), "Domain object cannot be null.");
            }

            var schemaDto = new SchemaDto(domain.GUID.ToString())
            {
                Name = domain.SchemaName,
                ReadAccessLevel = (AccessLevelDto)domain.ReadAccessLevel,
                WriteAccessLevel = (AccessLevelDto)domain.WriteAccessLevel
            };

            // Each field DTO points back at the same schemaDto that is being filled, so field and
            // schema DTOs reference each other.
            domain.ListFields().ToList().ForEach(field => {
                var fieldDto = new FieldDto
                {
                    Name = field.FieldName,
                    FieldType = field.ValueType,
                    ContainerType = field.ContainerType.ToString(),
                    SpecTypeId = field.GetSpecTypeId().TypeId,
                    Schema = schemaDto,
                    SubSchemaGUID = field.SubSchemaGUID
                };
                schemaDto.Fields.Add(fieldDto);
            });


            return schemaDto;
        }
    }
}
