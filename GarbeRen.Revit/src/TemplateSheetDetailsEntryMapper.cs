/*
 * Converts a single name/value template sheet detail entry between model and DTO. The model takes
 * both values through its constructor, while the DTO gets them as properties.
 */
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;


namespace GarbeRen.Revit
{
    public class TemplateSheetDetailsEntryMapper : IMapper<Models.TemplateSheetDetailsEntry, RevitTemplateSheetDetailsEntryDto>
    {

        public TemplateSheetDetailsEntryMapper()
        {
        }

        public Models.TemplateSheetDetailsEntry MapToDomain(RevitTemplateSheetDetailsEntryDto dto)
        {
            Logger.LogDebug($"{nameof(TemplateSheetDetailsEntryMapper)}.{nameof(MapToDomain)}");
            // Throwing here means a null element inside a category's entry list stops the category
            // mapping instead of producing a gap.
            if (dto == null) throw new ArgumentNullException(nameof(dto), "DTO object cannot be null.");

            // The empty initializer sets nothing; Name and Value are fixed by the constructor call
            // alone.
            var model = new Models.TemplateSheetDetailsEntry(dto.Name, dto.Value)
            {
            };

            return model;
        }

        public RevitTemplateSheetDetailsEntryDto MapToDto(Models.TemplateSheetDetailsEntry domain)
        {
            Logger.LogDebug($"{nameof(TemplateSheetDetailsEntryMapper)}.{nameof(MapToDto)}");
            if (domain == null) throw new ArgumentNullException(nameof(domain), "Domain object cannot be null.");

            var dto = new RevitTemplateSheetDetailsEntryDto
            {
                Name = domain.Name,
                Value = domain.Value,
            };

            return dto;
        }
    }
}
