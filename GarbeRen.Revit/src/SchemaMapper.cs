/*
 * Converts Revit extensible-storage schemas into a DTO with one entry per field, and turns such a
 * DTO back into a live schema. MapToDomain first looks the GUID up among the schemas Revit already
 * knows and returns that schema if one is found. In that case the DTO's name, access levels and
 * fields are ignored. Only when no schema exists does it build a new one from the DTO, using
 * MapSpecTypeId to set a spec on each field being built.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using CommonDto = GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using System;

namespace GarbeRen.Revit;

public class SchemaMapper : IMapper<Schema, CommonDto.SchemaDto>
{
    public SchemaMapper()
    {
    }

    public Schema MapToDomain(CommonDto.SchemaDto dto)
    {
        Logger.LogDebug($"{nameof(SchemaMapper)}.{nameof(MapToDomain)}");
        if (dto is null) throw new ArgumentNullException(nameof(dto), "DTO object cannot be null.");

        // Guid text that does not parse throws FormatException here, before any lookup happens.
        if (Schema.Lookup(new Guid(dto.Guid)) is object)
        {
            return Schema.Lookup(new Guid(dto.Guid));
        }
        else
        {
            var sb = new SchemaBuilder(new Guid(dto.Guid));
            sb.SetReadAccessLevel(dto.ReadAccessLevel);
            sb.SetWriteAccessLevel(dto.WriteAccessLevel);
            sb.SetSchemaName(dto.Name);

            dto.Fields.ForEach((CommonDto.FieldDto fieldDto) =>
            {
                FieldBuilder afb;

                // Mapping and Parsing the Container Type to the AFBuilder.
                switch ((ContainerType)System.Enum.Parse(typeof(ContainerType), fieldDto.ContainerType))
                {
                    case ContainerType.Simple:
                        afb = sb.AddSimpleField(fieldDto.Name, fieldDto.FieldType);
                        break;

                    case ContainerType.Array:
                        afb = sb.AddArrayField(fieldDto.Name, fieldDto.FieldType);
                        break;

                    default:
                        throw new NotImplementedException();
                }

                // Setting SubGUID if there is one.
                if (fieldDto.SubSchemaGUID.HasValue)
                {
                    afb.SetSubSchemaGUID(fieldDto.SubSchemaGUID.Value);
                }

                // Mapping Parsing the SpecTypeId to the AFBuilder.
                MapSpecTypeId(afb, fieldDto);
            });


            return sb.Finish();
        }
    }

    private void MapSpecTypeId(FieldBuilder afb, CommonDto.FieldDto fieldDto)
    {
        Logger.LogDebug($"{nameof(SchemaMapper)}.{nameof(MapSpecTypeId)}");
        // Matching is case-insensitive because both sides are lower-cased. Only Length, Angle and
        // Custom are recognised. An empty id leaves the field without a spec, and any other id
        // throws NotImplementedException. A null id throws NullReferenceException at ToLower.
        var fieldSpecType = fieldDto.SpecTypeId.ToLower();

        if (fieldSpecType == SpecTypeId.Length.TypeId.ToLower())
        {
            afb.SetSpec(SpecTypeId.Length);
        }

        else if (fieldSpecType == SpecTypeId.Angle.TypeId.ToLower())
        {
            afb.SetSpec(SpecTypeId.Angle);
        }

        else if (fieldSpecType == SpecTypeId.Custom.TypeId.ToLower())
        {
            afb.SetSpec(SpecTypeId.Custom);
        }

        else if (fieldSpecType == String.Empty)
        {
            return;
        }

        else
        {
            throw new NotImplementedException();
        }

    }

    public CommonDto.SchemaDto MapToDto(Schema domain)
    {
        Logger.LogDebug($"{nameof(SchemaMapper)}.{nameof(MapToDto)}");
        if (domain is null) throw new ArgumentNullException(nameof(domain), "Domain object cannot be null.");

        var Result = new CommonDto.SchemaDto(domain.GUID.ToString());

        Result.Name = domain.SchemaName;
        Result.ReadAccessLevel = domain.ReadAccessLevel;
        Result.WriteAccessLevel = domain.WriteAccessLevel;
        domain.ListFields().ToList().ForEach(field =>
        {
            var fieldDto = new CommonDto.FieldDto
            {
                Name = field.FieldName,
                FieldType = field.ValueType
            };

            fieldDto.ContainerType = field.ContainerType.ToString();
            fieldDto.SpecTypeId = field.GetSpecTypeId().TypeId;
            // Each field DTO points back to the schema DTO that holds it, so the resulting object
            // graph is cyclic.
            fieldDto.Schema = Result;
            fieldDto.SubSchemaGUID = field.SubSchemaGUID;

            Result.Fields.Add(fieldDto);
        });


        return Result;

    }
}
