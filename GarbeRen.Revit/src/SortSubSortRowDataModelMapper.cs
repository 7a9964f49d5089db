/*
 * Converts a sort/sub-sort row between its Revit model and its DTO. It copies sort, sub-sort,
 * sheet name and initial sheet number directly, and the two string lists into new collections.
 * Both directions throw ArgumentNullException on null input instead of returning null.
 */
using GarbeRen.DataIsolation.Interfaces;
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.Revit.Models;
using System.Collections.ObjectModel;


namespace GarbeRen.Revit
{
    public class SortSubSortRowDataModelMapper : IMapper<Models.SortSubSortRowDataModel, RevitSortSubSortRowDataModelDto>
    {

        public SortSubSortRowDataModelMapper()
        {
        }

        public Models.SortSubSortRowDataModel MapToDomain(RevitSortSubSortRowDataModelDto dto)
        {
            Logger.LogDebug($"{nameof(SortSubSortRowDataModelMapper)}.{nameof(MapToDomain)}");
            if (dto == null) throw new ArgumentNullException(nameof(dto), "DTO object cannot be null.");

            var model = new Models.SortSubSortRowDataModel
            {
                Sort = dto.Sort,
                SubSort = dto.SubSort,
                SheetName = dto.SheetName,
                InitialSheetNumber = dto.InitialSheetNumber,
            };
            // The lists are copied, so later edits to the model's ObservableCollection leave the
            // DTO's list untouched. A null source list is skipped, which leaves the property as
            // the new model set it.
            if (dto.Sorts != null) model.Sorts = new ObservableCollection<string>(dto.Sorts.Select(s => s).ToList());
            if (dto.Subsorts != null) model.Subsorts = new ObservableCollection<string>(dto.Subsorts.Select(s => s).ToList());

            return model;
        }

        public RevitSortSubSortRowDataModelDto MapToDto(Models.SortSubSortRowDataModel domain)
        {
            Logger.LogDebug($"{nameof(SortSubSortRowDataModelMapper)}.{nameof(MapToDto)}");
            if (domain == null) throw new ArgumentNullException(nameof(domain), "Domain object cannot be null.");

            var dto = new RevitSortSubSortRowDataModelDto
            {
                Sort = domain.Sort,
                SubSort = domain.SubSort,
                SheetName = domain.SheetName,
                InitialSheetNumber = domain.InitialSheetNumber,
            };
            // Select(s => s) is an identity projection. ToList is what makes the separate
            // List<string>, so the DTO does not share the model's collection.
            if (domain.Sorts != null) dto.Sorts = domain.Sorts.Select(s => s).ToList();
            if (domain.Subsorts != null) dto.Subsorts = domain.Subsorts.Select(s => s).ToList();

            return dto;
        }
    }

}
