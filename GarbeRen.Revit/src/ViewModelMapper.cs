/*
 * Copies a view's source view name and option set code between ViewModel and ViewModelDto. These
 * are the only two values carried. Both directions throw ArgumentNullException on null input.
 */
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit
{
    public class ViewModelMapper : IMapper<ViewModel, ViewModelDto>
    {
        public ViewModelMapper()
        {
        }

        public ViewModel MapToDomain(ViewModelDto dto)
        {
            Logger.LogDebug($"{nameof(ViewModelMapper)}.{nameof(MapToDomain)}");
            if (dto == null) throw new ArgumentNullException(nameof(dto), "DTO object cannot be null.");

            // Values are copied unchecked, so a null or empty name or code passes through
            // unchanged.
            var model = new ViewModel
            {
                SourceViewName = dto.SourceViewName,
                OptSetCode = dto.OptSetCode,
            };

            return model;
        }

        public ViewModelDto MapToDto(ViewModel domain)
        {
            Logger.LogDebug($"{nameof(ViewModelMapper)}.{nameof(MapToDto)}");
            if (domain == null) throw new ArgumentNullException(nameof(domain), "Domain object cannot be null.");

            var dto = new ViewModelDto
            {
                SourceViewName = domain.SourceViewName,
                OptSetCode = domain.OptSetCode,
            };

            return dto;
        }
    }
}
