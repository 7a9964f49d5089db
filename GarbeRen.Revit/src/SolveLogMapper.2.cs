/*
 * Converts solve history between the stored DTO and the Revit domain log, in both directions.
 * MapToDomain reads the solve type from numeric text, converts the formatted start and finish
 * times to dates, rounds solve time to two decimals and copies the flags. It then appends selected
 * options and both kinds of failure messages to the collections the new log already exposes.
 * MapToDto reverses each step. The two message mappers are built once in the constructor and
 * reused for every message of every log. A null argument throws ArgumentNullException, while a
 * null child list is skipped and its target collection keeps what the constructor put there.
 */
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Helpers;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
using System;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Maps solve history entries, including option selections and both kinds of failure messages.
    /// </summary>
    public class SolveLogMapper : IMapper<Models.SolveLog, SolveLogRevitDto>
    {

        /// <summary>
        /// Handles Revit failure messages in both directions; the next field does the same for
        /// GarbeRen failure messages, so the two message kinds never share a mapper.
        /// </summary>
        private readonly IMapper<GarbeRen.Revit.Models.FailureMessageModel, DataIsolation.DTOs.FailureMessageModelDto> failureMessageModelMapper;
        private readonly IMapper<GarbeRen.Common.Models.FailureMessage, DataIsolation.DTOs.FailureMessageDto> failureMessageMapper;

        public SolveLogMapper()
        {
            this.failureMessageModelMapper = new FailureMessageModelMapper();
            this.failureMessageMapper = new global::GarbeRen.Common.FailureMessageMapper();
        }

        /// <summary>
        /// Times pass through FormatSolveLogDateTime before Conversions.ToDate; MapToDto goes back
        /// through Conversions.ToString and ParseSolveLogDateTime, so the two helpers must stay in
        /// step. Solve time is rounded on load, for example 12.3456 becomes 12.35.
        /// </summary>
        public GarbeRen.Revit.Models.SolveLog MapToDomain(SolveLogRevitDto dto)
        {
            Logger.LogDebug($"{nameof(SolveLogMapper)}.{nameof(MapToDomain)}");
            if (dto == null)
            {
                throw new ArgumentNullException(nameof(dto), "DTO object cannot be null.");
            }

            // SolveType is stored as numeric text; a non-numeric value throws at this conversion.
            var log = new GarbeRen.Revit.Models.SolveLog((SolveRequest)Conversions.ToInteger(dto.SolveType))
            { 
                Failed = dto.Failed,
                User = dto.User,
                StartTime = Conversions.ToDate(SolveHistoryUtils.FormatSolveLogDateTime(dto.StartTime)),
                FinishTime = Conversions.ToDate(SolveHistoryUtils.FormatSolveLogDateTime(dto.FinishTime)),
                SolveTime = Math.Round(Convert.ToDouble(dto.SolveTime), 2),
                ProjectFileName = dto.ProjectFileName,
                SolvedFilePath = dto.SolvedFilePath,
                ExportFBX = dto.ExportFBX,
                ExportIFC = dto.ExportIFC,
                ExportXray = dto.ExportXray,
                Mirror = dto.Mirror,
                ExecuteRoutines = dto.ExecuteRoutines,
                ExportPDF = dto.ExportPDF,
                OptionSet = dto.OptionSet,
            };

            if (dto.SelectedOptions != null)
            {
                foreach (var o in dto.SelectedOptions)
                {
                    var optsel = OptSelFactory.CreateOptSel(o);
                    // Options the factory cannot build are dropped without a warning.
                    if (optsel != null)
                            log.SelectedOptions.Add(optsel);
                }
            }

            if (dto.RevitFailureMessages != null)
            {
                foreach (var fm in dto.RevitFailureMessages)
                {
                    // Messages are mapped one at a time and appended in source order, so their
                    // order is kept.
                    var failureMessage = failureMessageModelMapper.MapToDomain(fm);
                    log.RevitFailureMessages.Add(failureMessage);
                }
            }

            if (dto.GarbeRenFailureMessages != null)
            {
                foreach (var fm in dto.GarbeRenFailureMessages)
                {
                    var failureMessage = failureMessageMapper.MapToDomain(fm);
                    log.GarbeRenFailureMessages.Add(failureMessage);
                }
            }

            return log;
        }

        /// <summary>
        /// Null options are not filtered here, so every option in the domain list gives one Add
        /// call, whatever CreateOptSelDto returns.
        /// </summary>
        public SolveLogRevitDto MapToDto(GarbeRen.Revit.Models.SolveLog domain)
        {
            Logger.LogDebug($"{nameof(SolveLogMapper)}.{nameof(MapToDto)}");
            if (domain == null)
            {
                throw new ArgumentNullException(nameof(domain), "Domain object cannot be null.");
            }

            // The enum is written as its integer value in text form, for example "3", which
            // MapToDomain reads back with Conversions.ToInteger.
            var log = new SolveLogRevitDto(Convert.ToInt32(domain.SolveType).ToString())
            {
                Failed = domain.Failed,
                User = domain.User,
                StartTime = GarbeRen.Revit.Models.SolveLog.ParseSolveLogDateTime(Conversions.ToString(domain.StartTime)),
                FinishTime = GarbeRen.Revit.Models.SolveLog.ParseSolveLogDateTime(Conversions.ToString(domain.FinishTime)),
                SolveTime = Conversions.ToDouble(domain.SolveTime.ToString()),
                ProjectFileName = domain.ProjectFileName,
                SolvedFilePath = domain.SolvedFilePath,
                ExportFBX = domain.ExportFBX,
                ExportIFC = domain.ExportIFC,
                ExportXray = domain.ExportXray,
                Mirror = domain.Mirror,
                ExecuteRoutines = domain.ExecuteRoutines,
                ExportPDF = domain.ExportPDF,
                OptionSet = domain.OptionSet,
            };
            if (domain.SelectedOptions != null)
            {
                foreach (var o in domain.SelectedOptions)
                {
                    log.SelectedOptions.Add(OptSelFactory.CreateOptSelDto(o));
                }
            }

            if (domain.RevitFailureMessages != null)
            {
                foreach (var fm in domain.RevitFailureMessages)
                {
                    // Uses the same mapper instance as MapToDomain, so one SolveLogMapper keeps
                    // both directions of Revit message mapping consistent.
                    var dto = failureMessageModelMapper.MapToDto(fm);
                    log.RevitFailureMessages.Add(dto);
                }
            }

            if (domain.GarbeRenFailureMessages != null)
            {
                foreach (var fm in domain.GarbeRenFailureMessages)
                {
                    // GarbeRen messages go through the Common mapper and land in their own list,
                    // apart from the Revit messages.
                    var dto = failureMessageMapper.MapToDto(fm);
                    log.GarbeRenFailureMessages.Add(dto);
                }
            }

            return log;
        }
    }
}
