/*
 * Converts detail-sheet settings between the Revit domain model and its DTO in both directions, so
 * the same settings can be stored and read back. Each direction copies the scalar settings one to
 * one. It then rebuilds the nested row and file collections by running every element through a
 * freshly created child mapper, so no mapper state is shared between elements or calls. The PDF
 * sheet-set entries are handled inline: entries that are null or have no sheet set name are
 * dropped, and the insert position is the enum in the domain model and its name as a string in the
 * DTO.
 */
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.RevitExtensions;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Helpers;
using GarbeRen.Revit.Views.Windows;
using System;
using System.Collections.Generic;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.ExtensibleStorage;
using Autodesk.Revit.UI;
using Microsoft.CSharp;
using static GarbeRen.Revit.Models.DetailSettingsModel;
using static GarbeRen.Revit.Models.RevitSolveRoutine;
using static GarbeRen.Revit.Models.SortSubSchemaRow;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Holds no fields, so one instance can be reused for any number of calls in either direction.
    /// </summary>
    public class DetailSettingsModelMapper : IMapper<Models.DetailSettingsModel, RevitDetailSettingsModelDto>
    {
        public DetailSettingsModelMapper() { }

        

        /// <summary>
        /// Throws on a null DTO. Both nested lists are created in the initializer before they are
        /// filled, so a DTO whose row or file collection is null still yields empty lists on the
        /// result, never nulls.
        /// </summary>
        public Models.DetailSettingsModel MapToDomain(RevitDetailSettingsModelDto dto)
        {
            Logger.LogDebug($"{nameof(DetailSettingsModelMapper)}.{nameof(MapToDomain)}");
            if (dto == null)
            {
                throw new ArgumentNullException(nameof(dto), "DTO object cannot be null.");
            }

            var detailSettingsModel = new Models.DetailSettingsModel
            {
                ReferenceProject = dto.ReferenceProject,
                TemplateSheetUniqueId = dto.TemplateSheetUniqueId,
                TemplateViewTitleUniqueId = dto.TemplateViewTitleUniqueId,
                DestinationProjectGUID = dto.DestinationProjectGUID,
                UseTemplateSheetParameters = dto.UseTemplateSheetParameters,
                ReplaceAllExistingDetails = dto.ReplaceAllExistingDetails,
                RemoveAllUnassignedDetailsDetailBubbles = dto.RemoveAllUnassignedDetailsDetailBubbles,
                X = dto.X,
                Y = dto.Y,
                NoOfRows = dto.NoOfRows,
                NoOfColumns = dto.NoOfColumns,
                AreaWidth = dto.AreaWidth,
                AreaHeight = dto.AreaHeight,
                TitleVerticalOffset = dto.TitleVerticalOffset,
                TitleHorizontalOffset = dto.TitleHorizontalOffset,
                SheetSort = dto.SheetSort,
                SheetSubsort = dto.SheetSubsort,
                SheetName = dto.SheetName,
                SheetNumber = dto.SheetNumber,
                GroupDetailsBySort = dto.GroupDetailsBySort,
                SortSubSortRows = new List<Models.SortSubSortRowDataModel>(),
                TemplateSheetDetailsFiles = new List<Models.TemplateSheetDetailsFile>()
            };

            // Elements are appended in the DTO's order, so any ordering the stored rows carry
            // survives the conversion.
            if (dto.SortSubSortRows != null) {
                foreach (var sortSubSortRow in dto.SortSubSortRows) {
                    var sortSubSortRowMapper = new SortSubSortRowDataModelMapper();
                    detailSettingsModel.SortSubSortRows.Add(sortSubSortRowMapper.MapToDomain(sortSubSortRow));
                }
            }

            if (dto.TemplateSheetDetailsFiles != null) {
                foreach (var tsdf in dto.TemplateSheetDetailsFiles) {
                    var tsdfMapper = new TemplateSheetDetailsFileMapper();
                    detailSettingsModel.TemplateSheetDetailsFiles.Add(tsdfMapper.MapToDomain(tsdf));
                }
            }

            // PDF output: ordered list of "add these sheets to this sheet set" entries.
            // An absent collection (null) leaves the domain list untouched.
            if (dto.PDFOutputSheetSets != null) {
                // The list is created only once the DTO collection is known to exist. A DTO
                // carrying an empty collection therefore replaces the domain list with an empty
                // one, while a null collection does not.
                detailSettingsModel.PDFOutputSheetSets = new List<Models.PDFOutputSheetSetSetting>();
                foreach (var pdfSetDto in dto.PDFOutputSheetSets) {
                    // Unnamed or null entries are skipped silently, so they disappear after one
                    // round trip through the mapper.
                    if (pdfSetDto == null || string.IsNullOrEmpty(pdfSetDto.SheetSetName)) {
                        continue;
                    }

                    // The position is parsed case-insensitively by name; numeric values are accepted too.
                    var insertPosition = DetailSheetInsertPosition.AtEnd;
                    // Missing or whitespace text keeps AtEnd with no warning; for example
                    // "aftersheet" parses to AfterSheet because case is ignored. When parsing
                    // fails, the warning reports whatever value TryParse left in insertPosition,
                    // and that same value is the one stored below.
                    if (!string.IsNullOrWhiteSpace(pdfSetDto.InsertPosition) 
                        && !Enum.TryParse(pdfSetDto.InsertPosition, true, out insertPosition))
                    {
                        Logger.LogWarning($"{nameof(DetailSettingsModelMapper)}: unknown insert position "
                            + $"'{pdfSetDto.InsertPosition}' for sheet set '{pdfSetDto.SheetSetName}'; "
                            + $"defaulting to {insertPosition}");
                    }

                    // A null AfterSheetNumber becomes an empty string, so every kept entry has a
                    // non-null sheet number in the domain model.
                    detailSettingsModel.PDFOutputSheetSets.Add(new Models.PDFOutputSheetSetSetting
                    {
                        SheetSetName = pdfSetDto.SheetSetName,
                        InsertPosition = insertPosition,
                        AfterSheetNumber = pdfSetDto.AfterSheetNumber ?? string.Empty
                    });
                }
            }

            return detailSettingsModel;
        }

        /// <summary>
        /// Throws on a null domain object. Afterwards every DTO list is non-null, because each one
        /// is created before filling, even when the domain side has nothing to copy.
        /// </summary>
        public RevitDetailSettingsModelDto MapToDto(Models.DetailSettingsModel domain)
        {
            Logger.LogDebug($"{nameof(DetailSettingsModelMapper)}.{nameof(MapToDto)}");
            if (domain == null)
            {
                throw new ArgumentNullException(nameof(domain), "Domain object cannot be null.");
            }

            var dto = new RevitDetailSettingsModelDto
            {
                ReferenceProject = domain.ReferenceProject,
                TemplateSheetUniqueId = domain.TemplateSheetUniqueId,
                TemplateViewTitleUniqueId = domain.TemplateViewTitleUniqueId,
                DestinationProjectGUID = domain.DestinationProjectGUID,
                UseTemplateSheetParameters = domain.UseTemplateSheetParameters,
                ReplaceAllExistingDetails = domain.ReplaceAllExistingDetails,
                RemoveAllUnassignedDetailsDetailBubbles = domain.RemoveAllUnassignedDetailsDetailBubbles,
                X = domain.X,
                Y = domain.Y,
                NoOfRows = domain.NoOfRows,
                NoOfColumns = domain.NoOfColumns,
                AreaWidth = domain.AreaWidth,
                AreaHeight = domain.AreaHeight,
                TitleVerticalOffset = domain.TitleVerticalOffset,
                TitleHorizontalOffset = domain.TitleHorizontalOffset,
                SheetSort = domain.SheetSort,
                SheetSubsort = domain.SheetSubsort,
                SheetName = domain.SheetName,
                SheetNumber = domain.SheetNumber,
                GroupDetailsBySort = domain.GroupDetailsBySort,
                SortSubSortRows = new List<RevitSortSubSortRowDataModelDto>(),
                TemplateSheetDetailsFiles = new List<RevitTemplateSheetDetailsFileDto>()
            };


            if (domain.SortSubSortRows != null) { 
                foreach (var sortSubSortRow in domain.SortSubSortRows) {
                    var sortSubSortRowMapper = new SortSubSortRowDataModelMapper();
                    dto.SortSubSortRows.Add(sortSubSortRowMapper.MapToDto(sortSubSortRow));
                }
            }

            if (domain.TemplateSheetDetailsFiles != null) {
                foreach (var tsdf in domain.TemplateSheetDetailsFiles) {
                    var tsdfMapper = new TemplateSheetDetailsFileMapper();
                    dto.TemplateSheetDetailsFiles.Add(tsdfMapper.MapToDto(tsdf));
                }
            }

            // PDF output: the position is written as the enum name (e.g. "AfterSheet");
            // the sheet number is only kept when inserting after a sheet.
            dto.PDFOutputSheetSets = new List<RevitPDFOutputSheetSetDto>();
            // Unlike MapToDomain, the DTO list exists even when the domain list is null. Reading
            // such a DTO back therefore gives an empty domain list rather than leaving that list
            // as the model created it.
            if (domain.PDFOutputSheetSets != null) {
                foreach (var sheetSet in domain.PDFOutputSheetSets) {
                    if (sheetSet == null || string.IsNullOrEmpty(sheetSet.SheetSetName)) {
                        continue;
                    }

                    // Example: AtEnd with AfterSheetNumber "A-101" is written as "AtEnd" with an
                    // empty number, so the number is lost. AfterSheet with "A-101" keeps it, and
                    // MapToDomain parses "AfterSheet" back to the same enum value.
                    dto.PDFOutputSheetSets.Add(new RevitPDFOutputSheetSetDto
                    {
                        SheetSetName = sheetSet.SheetSetName,
                        InsertPosition = sheetSet.InsertPosition.ToString(),
                        AfterSheetNumber = sheetSet.InsertPosition == DetailSheetInsertPosition.AfterSheet
                            ? sheetSet.AfterSheetNumber
                            : string.Empty
                    });
                }
            }

            return dto;
        }
    }
}
