/*
 * Converts a Revit ForgeTypeId to and from a DTO holding only its TypeId string, so the identifier
 * can be passed around as plain data. Each direction throws ArgumentNullException on null input.
 */
using GarbeRen.DataIsolation.Interfaces;
using System;
using Autodesk.Revit.DB;
using DTOs = GarbeRen.DataIsolation.DTOs;


namespace GarbeRen.Revit
{
    public class ForgeTypeIdMapper : IMapper<ForgeTypeId, DTOs.ForgeTypeIdDto>
    {
        public ForgeTypeIdMapper() { }

        public ForgeTypeId MapToDomain(DTOs.ForgeTypeIdDto dto)
        {
            Logger.LogDebug($"{nameof(ForgeTypeIdMapper)}.{nameof(MapToDomain)}");
            if (dto == null)
            {
                throw new ArgumentNullException(nameof(dto), "DTO object cannot be null.");
            }

            // The TypeId string is passed through unchanged. Nothing here checks that it names a
            // known spec or unit.
            var forgeTypeId = new ForgeTypeId(dto.TypeId);
            return forgeTypeId;
        }

        public DTOs.ForgeTypeIdDto MapToDto(ForgeTypeId domain)
        {
            Logger.LogDebug($"{nameof(ForgeTypeIdMapper)}.{nameof(MapToDto)}");
            if (domain == null)
            {
                throw new ArgumentNullException(nameof(domain), "Domain object cannot be null.");
            }

            var dto = new DTOs.ForgeTypeIdDto
            {
                TypeId = domain.TypeId
            };

            return dto;
        }
    }
}
