/*
 * Converts extensible storage fields to DTOs and back. The domain direction does not rebuild a
 * field from the DTO's type details; it passes the schema DTO and field name to
 * FieldFactory.GetFieldRevit and returns whatever that gives. The DTO direction records name,
 * value type, container type name, spec and sub-schema GUID, and maps the schema through the
 * mapper from MapperFactory.
 */
#region Using Directives

using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using System;
using Autodesk.Revit.DB.ExtensibleStorage;
#endregion

namespace GarbeRen.Revit
{
    public class FieldMapper : IMapper<Field, FieldDto>
    {
        public FieldMapper() { }

        /// <summary>
        /// Throws on a null DTO. Only Schema and Name are read, so the DTO's other field details
        /// play no part here.
        /// </summary>
        public Field MapToDomain(FieldDto dto)
        {
            Logger.LogDebug($"{nameof(FieldMapper)}.{nameof(MapToDomain)}");
            if (dto == null) {
                throw new ArgumentNullException(nameof(dto), "DTO object cannot be null.");
            }

            var field = FieldFactory.GetFieldRevit(dto.Schema, dto.Name);
            return field;
        }

        public FieldDto MapToDto(Field domain)
        {
            Logger.LogDebug($"{nameof(FieldMapper)}.{nameof(MapToDto)}");
            if (domain == null) {
                throw new ArgumentNullException(nameof(domain), "Domain object cannot be null.");
            }

            var fieldDto = new FieldDto
            {
                Name = domain.FieldName,
                Schema = MapperFactory.GetSchemaMapper().MapToDto(domain.Schema),
                FieldType = domain.ValueType,
                ContainerType = domain.ContainerType.ToString(),
                SpecTypeId = domain.GetSpecTypeId().ToString(),
                SubSchemaGUID = domain.SubSchemaGUID
            };

            return fieldDto;
        }
    }

}
