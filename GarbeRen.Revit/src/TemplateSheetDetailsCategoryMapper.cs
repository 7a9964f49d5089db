/*
 * Maps a template sheet details category, a name plus its entries, between model and DTO, handing
 * each entry to TemplateSheetDetailsEntryMapper. Each direction assigns a fresh entry collection
 * first, so the result always has one, empty when the source list is null or empty. Callers can
 * therefore iterate Entries without a null check.
 */
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using System.Collections.ObjectModel;


namespace GarbeRen.Revit
{
    public class TemplateSheetDetailsCategoryMapper : IMapper<Models.TemplateSheetDetailsCategory, RevitTemplateSheetDetailsCategoryDto>
    {

        public TemplateSheetDetailsCategoryMapper()
        {
        }

        public Models.TemplateSheetDetailsCategory MapToDomain(RevitTemplateSheetDetailsCategoryDto dto)
        {
            Logger.LogDebug($"{nameof(TemplateSheetDetailsCategoryMapper)}.{nameof(MapToDomain)}");
            if (dto == null) throw new ArgumentNullException(nameof(dto), "DTO object cannot be null.");

            // The name reaches the model through its constructor rather than a property
            // initializer.
            var model = new Models.TemplateSheetDetailsCategory(dto.Name);

            // Assigned before the null check, so this replaces anything the constructor set, even
            // when there are no entries to copy.
            model.Entries = new ObservableCollection<TemplateSheetDetailsEntry>();
            if (dto.Entries != null)
            {
                foreach (var entry in dto.Entries)
                {
                    // A new stateless entry mapper per entry. A null element makes it throw, which
                    // aborts the whole category mapping.
                    var entryModel = new TemplateSheetDetailsEntryMapper().MapToDomain(entry);
                    model.Entries.Add(entryModel);
                }
            }

            return model;
        }

        public RevitTemplateSheetDetailsCategoryDto MapToDto(Models.TemplateSheetDetailsCategory domain)
        {
            Logger.LogDebug($"{nameof(TemplateSheetDetailsCategoryMapper)}.{nameof(MapToDto)}");
            if (domain == null) throw new ArgumentNullException(nameof(domain), "Domain object cannot be null.");

            var dto = new RevitTemplateSheetDetailsCategoryDto
            {
                Name = domain.Name,
            };

            // As with the model, the DTO always gets its own new list rather than keeping one from
            // its initializer.
            dto.Entries = new List<RevitTemplateSheetDetailsEntryDto>();
            if (domain.Entries != null)
            {
                foreach (var entry in domain.Entries)
                {
                    var entryDto = new TemplateSheetDetailsEntryMapper().MapToDto(entry);
                    dto.Entries.Add(entryDto);
                }
            }

            return dto;
        }
    }
}
