/*
 * Maps one name/value entry between domain and DTO form. TemplateSheetDetailsCategoryMapper calls
 * it for each entry, and it keeps no state between calls.
 */
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit;

public class TemplateSheetDetailsEntryMapper : IMapper<TemplateSheetDetailsEntry, RevitTemplateSheetDetailsEntryDto>
{
    public TemplateSheetDetailsEntryMapper() { }

    public TemplateSheetDetailsEntry MapToDomain(RevitTemplateSheetDetailsEntryDto dto)
    {
        Logger.LogDebug($"{nameof(TemplateSheetDetailsEntryMapper)}.{nameof(TemplateSheetDetailsEntryMapper.MapToDomain)}");
        // Null input throws ArgumentNullException in both directions, which also ends any category
        // mapping that called it.
        if (dto == null) throw new ArgumentNullException(nameof(dto), "DTO object cannot be null.");
        // Name and value are passed by position, so the argument order must match the constructor.
        return new TemplateSheetDetailsEntry(dto.Name, dto.Value);
    }

    public RevitTemplateSheetDetailsEntryDto MapToDto(TemplateSheetDetailsEntry domain)
    {
        Logger.LogDebug($"{nameof(TemplateSheetDetailsEntryMapper)}.{nameof(TemplateSheetDetailsEntryMapper.MapToDto)}");
        if (domain == null) throw new ArgumentNullException(nameof(domain), "Domain object cannot be null.");
        var dto = new RevitTemplateSheetDetailsEntryDto
        {
            Name = domain.Name,
            Value = domain.Value
        };
        return dto;
    }
}
