/*
 * Maps a template sheet details category, a name plus a list of entries, between domain and DTO
 * form, handing each entry to TemplateSheetDetailsEntryMapper. Both directions throw
 * ArgumentNullException on null input. Both start the target with an empty entry collection, so a
 * null source list gives an empty list, not null.
 */
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit;

public class TemplateSheetDetailsCategoryMapper : IMapper<TemplateSheetDetailsCategory, RevitTemplateSheetDetailsCategoryDto>
{
    public TemplateSheetDetailsCategoryMapper() { }

    public TemplateSheetDetailsCategory MapToDomain(RevitTemplateSheetDetailsCategoryDto dto)
    {
        Logger.LogDebug($"{nameof(TemplateSheetDetailsCategoryMapper)}.{nameof(TemplateSheetDetailsCategoryMapper.MapToDomain)}");
        if (dto == null) throw new ArgumentNullException(nameof(dto), "DTO object cannot be null.");
        // The name goes through the constructor. Entries is set to an empty collection first so
        // the loop below can add to it.
        var domain = new TemplateSheetDetailsCategory(dto.Name)
        {
            Entries = []
        };

        if (dto.Entries != null)
        {
            foreach (var entryDto in dto.Entries)
            {
                // A new entry mapper is made for each entry. A null item in the list makes that
                // mapper throw, which stops the whole category mapping.
                var entryDomain = new TemplateSheetDetailsEntryMapper().MapToDomain(entryDto);
                domain.Entries.Add(entryDomain);
            }
        }

        return domain;
    }

    public RevitTemplateSheetDetailsCategoryDto MapToDto(TemplateSheetDetailsCategory domain)
    {
        Logger.LogDebug($"{nameof(TemplateSheetDetailsCategoryMapper)}.{nameof(TemplateSheetDetailsCategoryMapper.MapToDto)}");
        if (domain == null) throw new ArgumentNullException(nameof(domain), "Domain object cannot be null.");
        var dto = new RevitTemplateSheetDetailsCategoryDto
        {
            Name = domain.Name,
            Entries = []
        };

        if (domain.Entries != null)
        {
            foreach (var entryDomain in domain.Entries)
            {
                var entryDto = new TemplateSheetDetailsEntryMapper().MapToDto(entryDomain);
                dto.Entries.Add(entryDto);
            }
        }

        return dto;
    }
}
