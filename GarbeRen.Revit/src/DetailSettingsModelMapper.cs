/*
 * Converts detail-placement settings between the domain model and its transport DTO, in both
 * directions. Scalar settings are copied field for field. Sort/subsort rows and template detail
 * files go through their own mappers, with a new mapper instance for each element. A PDF sheet-set
 * entry holds its insert position as an enum on the domain side and as the enum's name on the DTO
 * side: MapToDto writes the name and MapToDomain parses it back, ignoring case. Entries that are
 * null or have an empty sheet set name are dropped in both directions.
 */
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;

namespace GarbeRen.Revit;

public class DetailSettingsModelMapper : IMapper<DetailSettingsModel, RevitDetailSettingsModelDto>
{
    public DetailSettingsModelMapper() { }

    /// <summary>
    /// Builds a new domain model from the DTO and throws ArgumentNullException for a null DTO. The
    /// row and file lists are always assigned, and are empty when the DTO's list is null. The
    /// sheet-set list is assigned only when the DTO has one; otherwise the property keeps whatever
    /// the newly constructed model holds.
    /// </summary>
    public DetailSettingsModel MapToDomain(RevitDetailSettingsModelDto dto)
    {
        Logger.LogDebug($"{nameof(DetailSettingsModelMapper)}.{nameof(MapToDomain)}");
        if (dto == null) throw new ArgumentNullException(nameof(dto), "DTO object cannot be null.");

        var Result = new DetailSettingsModel
        {
            ReferenceProject              = dto.ReferenceProject,
            TemplateSheetUniqueId         = dto.TemplateSheetUniqueId,
            TemplateViewTitleUniqueId     = dto.TemplateViewTitleUniqueId,
            DestinationProjectGUID        = dto.DestinationProjectGUID,
            UseTemplateSheetParameters    = dto.UseTemplateSheetParameters,
            ReplaceAllExistingDetails     = dto.ReplaceAllExistingDetails,
            RemoveAllUnassignedDetailsDetailBubbles = dto.RemoveAllUnassignedDetailsDetailBubbles,
            X                             = dto.X,
            Y                             = dto.Y,
            NoOfRows                      = dto.NoOfRows,
            NoOfColumns                   = dto.NoOfColumns,
            AreaWidth                     = dto.AreaWidth,
            AreaHeight                    = dto.AreaHeight,
            TitleVerticalOffset           = dto.TitleVerticalOffset,
            TitleHorizontalOffset         = dto.TitleHorizontalOffset,
            SheetSort                     = dto.SheetSort,
            SheetSubsort                  = dto.SheetSubsort,
            SheetName                     = dto.SheetName,
            SheetNumber                   = dto.SheetNumber,
            GroupDetailsBySort            = dto.GroupDetailsBySort,
        };

        Result.SortSubSortRows = new List<SortSubSortRowDataModel>();
        if (dto.SortSubSortRows != null)
        {
            foreach (var rowDto in dto.SortSubSortRows)
            {
                var mapper = new SortSubSortRowDataModelMapper();
                Result.SortSubSortRows.Add(mapper.MapToDomain(rowDto));
            }
        }

        Result.TemplateSheetDetailsFiles = new List<TemplateSheetDetailsFile>();
        if (dto.TemplateSheetDetailsFiles != null)
        {
            foreach (var filesDto in dto.TemplateSheetDetailsFiles)
            {
                var mapper = new TemplateSheetDetailsFileMapper();
                Result.TemplateSheetDetailsFiles.Add(mapper.MapToDomain(filesDto));
            }
        }

        // Rich per-set dto (sheet set name + insert position) mapped 1:1 onto a
        // PDFOutputSheetSetSetting.
        if (dto.PDFOutputSheetSets != null)
        {
            // A DTO list that is present but empty gives an empty list. A missing list leaves the
            // property unassigned.
            Result.PDFOutputSheetSets = new List<PDFOutputSheetSetSetting>();
            foreach (var setDto in dto.PDFOutputSheetSets)
            {
                // Entries without a sheet set name are skipped, so the result can hold fewer
                // entries than the DTO. For example, three DTO entries, one with an empty name,
                // give two settings.
                if (setDto == null || string.IsNullOrEmpty(setDto.SheetSetName)) continue;

                // Parse the wire string back to enum; default to AtEnd if the
                // string is missing.
                var position = DetailSheetInsertPosition.AtEnd;
                // Parsing is attempted only for non-blank text, so a null, empty or
                // whitespace-only position such as "  " keeps AtEnd. Parsing ignores case, so
                // "aftersheet" gives AfterSheet. When the text does not parse, TryParse overwrites
                // position with the enum's default value. That value is what the warning reports
                // and what gets stored.
                if (!string.IsNullOrWhiteSpace(setDto.InsertPosition)
                    && !Enum.TryParse(setDto.InsertPosition, true, out position))
                {
                    Logger.LogWarning($"{nameof(DetailSettingsModelMapper)}: unknown insert position " +
                                      $"'{setDto.InsertPosition}' for sheet set '{setDto.SheetSetName}'; " +
                                      $"defaulting to {position}");
                }

                // A null after-sheet number becomes an empty string, so the domain setting never
                // holds null there.
                Result.PDFOutputSheetSets.Add(new PDFOutputSheetSetSetting
                {
                    SheetSetName     = setDto.SheetSetName,
                    InsertPosition   = position,
                    AfterSheetNumber = setDto.AfterSheetNumber ?? string.Empty
                });
            }
        }

        return Result;
    }

    /// <summary>
    /// Builds a new DTO from the domain model and throws ArgumentNullException for a null model.
    /// Unlike MapToDomain, this method always assigns all three list properties of the DTO, each
    /// empty when the model's list is null.
    /// </summary>
    public RevitDetailSettingsModelDto MapToDto(DetailSettingsModel domain)
    {
        Logger.LogDebug($"{nameof(DetailSettingsModelMapper)}.{nameof(MapToDto)}");
        if (domain == null) throw new ArgumentNullException(nameof(domain), "Domain object cannot be null.");

        var dto = new RevitDetailSettingsModelDto
        {
            ReferenceProject              = domain.ReferenceProject,
            TemplateSheetUniqueId         = domain.TemplateSheetUniqueId,
            TemplateViewTitleUniqueId     = domain.TemplateViewTitleUniqueId,
            DestinationProjectGUID        = domain.DestinationProjectGUID,
            UseTemplateSheetParameters    = domain.UseTemplateSheetParameters,
            ReplaceAllExistingDetails     = domain.ReplaceAllExistingDetails,
            RemoveAllUnassignedDetailsDetailBubbles = domain.RemoveAllUnassignedDetailsDetailBubbles,
            X                             = domain.X,
            Y                             = domain.Y,
            NoOfRows                      = domain.NoOfRows,
            NoOfColumns                   = domain.NoOfColumns,
            AreaWidth                     = domain.AreaWidth,
            AreaHeight                    = domain.AreaHeight,
            TitleVerticalOffset           = domain.TitleVerticalOffset,
            TitleHorizontalOffset         = domain.TitleHorizontalOffset,
            SheetSort                     = domain.SheetSort,
            SheetSubsort                  = domain.SheetSubsort,
            SheetName                     = domain.SheetName,
            SheetNumber                   = domain.SheetNumber,
            GroupDetailsBySort            = domain.GroupDetailsBySort,
        };

        dto.SortSubSortRows = new List<RevitSortSubSortRowDataModelDto>();
        if (domain.SortSubSortRows != null)
        {
            foreach (var rowModel in domain.SortSubSortRows)
            {
                var mapper = new SortSubSortRowDataModelMapper();
                dto.SortSubSortRows.Add(mapper.MapToDto(rowModel));
            }
        }

        dto.TemplateSheetDetailsFiles = new List<RevitTemplateSheetDetailsFileDto>();
        if (domain.TemplateSheetDetailsFiles != null)
        {
            foreach (var filesModel in domain.TemplateSheetDetailsFiles)
            {
                var mapper = new TemplateSheetDetailsFileMapper();
                dto.TemplateSheetDetailsFiles.Add(mapper.MapToDto(filesModel));
            }
        }

        // Each setting -> rich dto (sheet set name + insert position string).
        dto.PDFOutputSheetSets = new List<RevitPDFOutputSheetSetDto>();
        if (domain.PDFOutputSheetSets != null)
        {
            foreach (var setting in domain.PDFOutputSheetSets)
            {
                // This is the same filter as in MapToDomain, so an unnamed setting never reaches
                // the DTO.
                if (setting == null || string.IsNullOrEmpty(setting.SheetSetName)) continue;

                // Example: a setting with AfterSheet and number "A101" becomes InsertPosition
                // "AfterSheet" with AfterSheetNumber "A101". The same setting with AtEnd still
                // holds its number in the model but sends an empty string, so a round trip through
                // the DTO clears that number.
                dto.PDFOutputSheetSets.Add(new RevitPDFOutputSheetSetDto
                {
                    SheetSetName     = setting.SheetSetName,
                    InsertPosition   = setting.InsertPosition.ToString(),
                    // After-sheet number is only meaningful for AfterSheet mode.
                    AfterSheetNumber = setting.InsertPosition == DetailSheetInsertPosition.AfterSheet
                                           ? setting.AfterSheetNumber
                                           : string.Empty
                });
            }
        }

        return dto;
    }
}
