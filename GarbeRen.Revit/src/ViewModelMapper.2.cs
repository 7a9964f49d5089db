/*
 * Copies the source view name and the option set code between the view domain model and its DTO,
 * in both directions. Null input throws ArgumentNullException, and only these two values are
 * carried over.
 */
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit;

public class ViewModelMapper : IMapper<ViewModel, ViewModelDto>
{
    public ViewModelMapper() { }

    public ViewModel MapToDomain(ViewModelDto dto)
    {
        Logger.LogDebug($"{nameof(ViewModelMapper)}.{nameof(ViewModelMapper.MapToDomain)}");
        if (dto == null) throw new ArgumentNullException(nameof(dto), "DTO object cannot be null.");
        // Both strings are copied as they stand, with no checks or trimming, so null or empty
        // values pass through unchanged.
        var domain = new ViewModel
        {
            SourceViewName = dto.SourceViewName,
            OptSetCode = dto.OptSetCode
        };
        return domain;
    }

    public ViewModelDto MapToDto(ViewModel domain)
    {
        Logger.LogDebug($"{nameof(ViewModelMapper)}.{nameof(ViewModelMapper.MapToDto)}");
        if (domain == null) throw new ArgumentNullException(nameof(domain), "Domain object cannot be null.");
        var dto = new ViewModelDto
        {
            SourceViewName = domain.SourceViewName,
            OptSetCode = domain.OptSetCode
        };
        return dto;
    }
}
