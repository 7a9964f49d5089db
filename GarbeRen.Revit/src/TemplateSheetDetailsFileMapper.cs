/*
 * Maps a template sheet details file, keyed by its template sheet unique id and name, to and from
 * its DTO. Nested categories go through TemplateSheetDetailsCategoryMapper, which in turn maps
 * each entry, so one call converts the whole tree. The two directions treat the category list
 * differently. MapToDomain always assigns a new collection. MapToDto appends to whatever list the
 * DTO was constructed with.
 */
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using System.Collections.ObjectModel;


namespace GarbeRen.Revit
{
    public class TemplateSheetDetailsFileMapper : IMapper<Models.TemplateSheetDetailsFile, RevitTemplateSheetDetailsFileDto>
    {

        public TemplateSheetDetailsFileMapper()
        {
        }

        public Models.TemplateSheetDetailsFile MapToDomain(RevitTemplateSheetDetailsFileDto dto)
        {
            Logger.LogDebug($"{nameof(TemplateSheetDetailsFileMapper)}.{nameof(MapToDomain)}");
            if (dto == null) throw new ArgumentNullException(nameof(dto), "DTO object cannot be null.");

            // The unique id reaches the model through its constructor; the name is set afterwards
            // as a property.
            var model = new Models.TemplateSheetDetailsFile(dto.TemplateSheetUniqueId)
            {
                TemplateSheetName = dto.TemplateSheetName,
            };

            // Replaces any collection from the constructor, so the model ends up with exactly the
            // mapped categories, or none.
            model.TemplateSheetDetails = new ObservableCollection<TemplateSheetDetailsCategory>();
            if (dto.TemplateSheetDetails != null)
            {
                foreach (var details in dto.TemplateSheetDetails)
                {
                    var detailsModel = new TemplateSheetDetailsCategoryMapper().MapToDomain(details);
                    model.TemplateSheetDetails.Add(detailsModel);
                }
            }

            return model;
        }

        public RevitTemplateSheetDetailsFileDto MapToDto(Models.TemplateSheetDetailsFile domain)
        {
            Logger.LogDebug($"{nameof(TemplateSheetDetailsFileMapper)}.{nameof(MapToDto)}");
            if (domain == null) throw new ArgumentNullException(nameof(domain), "Domain object cannot be null.");

            var dto = new RevitTemplateSheetDetailsFileDto
            {
                TemplateSheetUniqueId = domain.TemplateSheetUniqueId,
                TemplateSheetName = domain.TemplateSheetName,
            };

            // When the model has no category list, the DTO's TemplateSheetDetails stays as its own
            // constructor left it.
            if (domain.TemplateSheetDetails != null)
            {
                foreach (var details in domain.TemplateSheetDetails)
                {
                    var detailsDto = new TemplateSheetDetailsCategoryMapper().MapToDto(details);
                    // Nothing here assigns TemplateSheetDetails, so this relies on
                    // RevitTemplateSheetDetailsFileDto creating that list itself.
                    dto.TemplateSheetDetails.Add(detailsDto);
                }
            }

            return dto;
        }
    }
}
