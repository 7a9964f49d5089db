/*
 * Copies a failure message between the domain model and its DTO in both directions. Severity,
 * default resolution and description are copied directly, and the failing and additional element
 * id collections are copied item by item into the target's own collections.
 */
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.RevitModels;
using System;

namespace GarbeRen.Revit
{
    public class FailureMessageModelMapper : IMapper<Models.FailureMessageModel, FailureMessageModelDto>
    {
        public FailureMessageModelMapper() { }

        /// <summary>
        /// Throws on a null DTO. Ids are added to the lists the new model already holds, so those
        /// lists must exist right after construction. A null id collection on the DTO leaves the
        /// model's list exactly as constructed.
        /// </summary>
        public Models.FailureMessageModel MapToDomain(FailureMessageModelDto dto)
        {
            Logger.LogDebug($"{nameof(FailureMessageModelMapper)}.{nameof(MapToDto)}");
            if (dto == null)
            {
                throw new ArgumentNullException(nameof(dto), "DTO object cannot be null.");
            }

            var failureMessageModel = new Models.FailureMessageModel
            {
                Severity = dto.Severity,
                DefaultResolution = dto.DefaultResolution,
                Description = dto.Description
            };

            if (dto.FailingElementIds != null) {
                foreach (var id in dto.FailingElementIds)
                    failureMessageModel.FailingElementIds.Add(id);
            }

            if (dto.AdditionalElementIds != null) {
                foreach (var id in dto.AdditionalElementIds)
                    failureMessageModel.AdditionalElementIds.Add(id);
            }

            return failureMessageModel;
        }

        /// <summary>
        /// Applies the same rules in the other direction. Ids are added to the new DTO's own
        /// collections, and a null collection on the domain side is skipped rather than copied as
        /// null.
        /// </summary>
        public FailureMessageModelDto MapToDto(Models.FailureMessageModel domain)
        {
            Logger.LogDebug($"{nameof(FailureMessageModelMapper)}.{nameof(MapToDto)}");
            if (domain == null)
            {
                throw new ArgumentNullException(nameof(domain), "Domain object cannot be null.");
            }

            var dto = new FailureMessageModelDto
            {
                Severity = domain.Severity,
                DefaultResolution = domain.DefaultResolution,
                Description = domain.Description
            };

            if (domain.FailingElementIds != null) {
                foreach (var id in domain.FailingElementIds)
                    dto.FailingElementIds.Add(id);
            }

            if (domain.AdditionalElementIds != null) {
                foreach (var id in domain.AdditionalElementIds)
                    dto.AdditionalElementIds.Add(id);
            }

            return dto;
        }
    }
}
