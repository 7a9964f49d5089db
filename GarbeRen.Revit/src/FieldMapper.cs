/*
 * Converts Revit extensible-storage fields to and from a serializable DTO.
 */
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit;
using System;

namespace GarbeRen.Revit;

public class FieldMapper : IMapper<Field, FieldDto>
{
    public FieldMapper()
    {
    }

    /// <summary>
    /// No new field is built here. The field is resolved through FieldFactory from the DTO's schema
    /// and field name, so only those two DTO values affect the result.
    /// </summary>
    public Field MapToDomain(FieldDto dto)
    {
        Logger.LogDebug($"{nameof(FieldMapper)}.{nameof(MapToDomain)}");
        if (dto is null) throw new ArgumentNullException(nameof(dto), "DTO object cannot be null.");

        var Result = FieldFactory.GetFieldRevit(dto.Schema, dto.Name);

        return Result;
    }

    public FieldDto MapToDto(Field domain)
    {
        Logger.LogDebug($"{nameof(FieldMapper)}.{nameof(MapToDto)}");
        if (domain is null) throw new ArgumentNullException(nameof(domain), "Domain object cannot be null.");

        var Result = new FieldDto();

        Result.Name = domain.FieldName;
        // The owning schema is converted by the mapper that MapperFactory supplies. The container
        // type and spec type are sent as strings.
        Result.Schema = MapperFactory.GetSchemaMapper().MapToDto(domain.Schema);
        Result.FieldType = domain.ValueType;
        Result.ContainerType = domain.ContainerType.ToString();
        Result.SpecTypeId = domain.GetSpecTypeId().ToString();
        Result.SubSchemaGUID = domain.SubSchemaGUID;

        return Result;
    }
}
