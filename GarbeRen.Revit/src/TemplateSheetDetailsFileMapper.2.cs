/*
 * Maps a whole template sheet details file, made of a sheet unique id, a sheet name and a list of
 * categories, between domain and DTO form. Each category goes to
 * TemplateSheetDetailsCategoryMapper, which in turn maps its entries. Both directions throw
 * ArgumentNullException on null input.
 */
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit;

public class TemplateSheetDetailsFileMapper : IMapper<TemplateSheetDetailsFile, RevitTemplateSheetDetailsFileDto>
{
    public TemplateSheetDetailsFileMapper() { }

    public TemplateSheetDetailsFile MapToDomain(RevitTemplateSheetDetailsFileDto dto)
    {
        Logger.LogDebug($"{nameof(TemplateSheetDetailsFileMapper)}.{nameof(TemplateSheetDetailsFileMapper.MapToDomain)}");
        if (dto == null) throw new ArgumentNullException(nameof(dto), "DTO object cannot be null.");
        // The unique id goes through the constructor. TemplateSheetDetails starts empty, so a null
        // DTO list gives an empty domain list.
        var domain = new TemplateSheetDetailsFile(dto.TemplateSheetUniqueId)
        {
            TemplateSheetName = dto.TemplateSheetName,
            TemplateSheetDetails = []
        };

        if (dto.TemplateSheetDetails != null)
        {
            foreach (var categoryDto in dto.TemplateSheetDetails)
            {
                var categoryDomain = new TemplateSheetDetailsCategoryMapper().MapToDomain(categoryDto);
                domain.TemplateSheetDetails.Add(categoryDomain);
            }
        }

        return domain;
    }

    public RevitTemplateSheetDetailsFileDto MapToDto(TemplateSheetDetailsFile domain)
    {
        Logger.LogDebug($"{nameof(TemplateSheetDetailsFileMapper)}.{nameof(TemplateSheetDetailsFileMapper.MapToDto)}");
        if (domain == null) throw new ArgumentNullException(nameof(domain), "Domain object cannot be null.");
        // This initializer sets no TemplateSheetDetails collection. The loop below adds to
        // whatever collection the new DTO already holds.
        var dto = new RevitTemplateSheetDetailsFileDto
        {
            TemplateSheetUniqueId = domain.TemplateSheetUniqueId,
            TemplateSheetName = domain.TemplateSheetName
        };

        if (domain.TemplateSheetDetails != null)
        {
            foreach (var categoryDomain in domain.TemplateSheetDetails)
            {
                var categoryDto = new TemplateSheetDetailsCategoryMapper().MapToDto(categoryDomain);
                // Categories are added in source order, so the DTO keeps the domain order.
                dto.TemplateSheetDetails.Add(categoryDto);
            }
        }

        return dto;
    }
}
