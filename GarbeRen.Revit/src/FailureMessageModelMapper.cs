/*
 * Copies a failure message between its domain model and its DTO. Severity, default resolution and
 * description are assigned directly, and the failing and additional element id lists are copied
 * item by item. Both methods add items into the collections of the newly constructed target rather
 * than assigning a list, so the result does not reuse the source's list object. A null source
 * collection leaves the target's collection as constructed.
 */
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using System;

namespace GarbeRen.Revit
{

    public class FailureMessageModelMapper : IMapper<FailureMessageModel, FailureMessageModelDto>
    {
        public FailureMessageModelMapper() { }

        public FailureMessageModel MapToDomain(FailureMessageModelDto dto)
        {
            Logger.LogDebug($"{nameof(FailureMessageModelMapper)}.{nameof(MapToDomain)}");
            if (dto is null) throw new System.ArgumentNullException(nameof(dto), "DTO object cannot be null.");

            var Result = new FailureMessageModel();

            Result.Severity = dto.Severity;
            Result.DefaultResolution = dto.DefaultResolution;
            Result.Description = dto.Description;

            // These appends need FailingElementIds and AdditionalElementIds to be non-null on a
            // freshly constructed FailureMessageModel; otherwise they throw
            // NullReferenceException.
            if (dto.FailingElementIds is not null)
            {
                foreach (var item in dto.FailingElementIds)
                {
                    Result.FailingElementIds.Add(item);
                }
            }
            if (dto.AdditionalElementIds is not null)
            {
                foreach (var item in dto.AdditionalElementIds)
                {
                    Result.AdditionalElementIds.Add(item);
                }
            }

            return Result;
        }

        public FailureMessageModelDto MapToDto(FailureMessageModel domain)
        {
            Logger.LogDebug($"{nameof(FailureMessageModelMapper)}.{nameof(MapToDto)}");
            if (domain is null) throw new ArgumentNullException(nameof(domain), "Domain object cannot be null.");

            var Result = new FailureMessageModelDto();

            Result.Severity = domain.Severity;
            Result.DefaultResolution = domain.DefaultResolution;
            Result.Description = domain.Description;
            
            // The DTO side follows the same rule: its constructor must provide both id collections
            // for these appends to succeed.
            if (domain.FailingElementIds is not null)
            {
                foreach (var item in domain.FailingElementIds)
                {
                    Result.FailingElementIds.Add(item);
                }
            }
            if (domain.AdditionalElementIds is not null)
            {
                foreach (var item in domain.AdditionalElementIds)
                {
                    Result.AdditionalElementIds.Add(item);
                }
            }

            return Result;
        }
    }
}
