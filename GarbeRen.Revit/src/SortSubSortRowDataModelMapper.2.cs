/*
 * Converts sort and sub-sort row data between the Revit domain model and its DTO in both
 * directions, copying the four single-value fields and the two string lists. Each direction throws
 * ArgumentNullException on null input. A list is copied only when the source list is non-null, so
 * a null source list leaves the target property as the target's own initializer set it.
 */
using System.Collections.ObjectModel;
using System.Linq;

using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit;

public class SortSubSortRowDataModelMapper : IMapper<SortSubSortRowDataModel, RevitSortSubSortRowDataModelDto>
{
    public SortSubSortRowDataModelMapper() { }

    public SortSubSortRowDataModel MapToDomain(RevitSortSubSortRowDataModelDto dto)
    {
        Logger.LogDebug($"{nameof(SortSubSortRowDataModelMapper)}.{nameof(SortSubSortRowDataModelMapper.MapToDomain)}");
        if (dto == null) throw new ArgumentNullException(nameof(dto), "DTO object cannot be null.");
        var domain = new SortSubSortRowDataModel
        {
            Sort = dto.Sort,
            SubSort = dto.SubSort,
            SheetName = dto.SheetName,
            InitialSheetNumber = dto.InitialSheetNumber
        };

        if (dto.Sorts != null)
        {
            // The identity Select adds nothing; ToList makes the copy. The new
            // ObservableCollection does not share storage with the DTO's list, so adding or
            // removing items on one side does not change the other.
            domain.Sorts = new ObservableCollection<string>(dto.Sorts.Select(s => s).ToList());
        }
        if (dto.Subsorts != null)
        {
            domain.Subsorts = new ObservableCollection<string>(dto.Subsorts.Select(s => s).ToList());
        }

        return domain;
    }

    public RevitSortSubSortRowDataModelDto MapToDto(SortSubSortRowDataModel domain)
    {
        Logger.LogDebug($"{nameof(SortSubSortRowDataModelMapper)}.{nameof(SortSubSortRowDataModelMapper.MapToDto)}");
        if (domain == null) throw new ArgumentNullException(nameof(domain), "Domain object cannot be null.");
        var dto = new RevitSortSubSortRowDataModelDto
        {
            Sort = domain.Sort,
            SubSort = domain.SubSort,
            SheetName = domain.SheetName,
            InitialSheetNumber = domain.InitialSheetNumber
        };

        if (domain.Sorts != null)
        {
            // Turns the observable collection back into a new plain list, so later edits to the
            // domain collection do not reach the DTO.
            dto.Sorts = domain.Sorts.Select(s => s).ToList();
        }
        if (domain.Subsorts != null)
        {
            dto.Subsorts = domain.Subsorts.Select(s => s).ToList();
        }

        return dto;
    }
}
