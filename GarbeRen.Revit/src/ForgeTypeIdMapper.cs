/*
 * Converts a Revit ForgeTypeId to a DTO and back, carrying only its TypeId string. MapToDomain
 * builds a new ForgeTypeId from that string, so a round trip gives a new object with the same
 * TypeId.
 */
using Autodesk.Revit.DB;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit;
using System;

namespace GarbeRen.Revit;

public class ForgeTypeIdMapper : IMapper<ForgeTypeId, ForgeTypeIdDto>
{
    public ForgeTypeIdMapper()
    {
    }

    public ForgeTypeId MapToDomain(ForgeTypeIdDto dto)
    {
        Logger.LogDebug($"{nameof(ForgeTypeIdMapper)}.{nameof(MapToDomain)}");
        if (dto is null) throw new ArgumentNullException(nameof(dto), "DTO object cannot be null.");

        return new ForgeTypeId(dto.TypeId);
    }

    public ForgeTypeIdDto MapToDto(ForgeTypeId domain)
    {
        Logger.LogDebug($"{nameof(ForgeTypeIdMapper)}.{nameof(MapToDto)}");
        if (domain is null) throw new ArgumentNullException(nameof(domain), "Domain object cannot be null.");

        return new ForgeTypeIdDto
        {
            TypeId = domain.TypeId
        };
    }
}
