/*
 * Converts a solve-run log between the Revit domain model and its DTO. Scalar run data is copied,
 * and the solve type, times and duration are converted between text and typed values. The nested
 * lists are converted item by item: selected options through OptSelFactory, Revit failure messages
 * through FailureMessageModelMapper, and the other failure messages through the common
 * FailureMessageMapper. Both failure-message mappers are created once in the constructor and
 * reused by every call.
 */
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Helpers;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using DomainSolveLog = GarbeRen.Revit.Models.SolveLog;
using DomainSolveRequest = GarbeRen.Revit.SolveRequest;
using Microsoft.VisualBasic.CompilerServices;
using System;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Maps solve run history. Revit failure messages and GarbeRen failure messages are mapped by
    /// two separate mappers.
    /// </summary>
    public class SolveLogMapper : IMapper<DomainSolveLog, SolveLogRevitDto>
    {
        private readonly IMapper<GarbeRen.Revit.Models.FailureMessageModel, FailureMessageModelDto> failureMessageModelMapper;
        private readonly IMapper<Common.Models.FailureMessage, FailureMessageDto> failureMessageMapper;

        public SolveLogMapper()
        {
            failureMessageModelMapper = new FailureMessageModelMapper();
            failureMessageMapper = new Common.FailureMessageMapper();
        }

        public DomainSolveLog MapToDomain(SolveLogRevitDto dto)
        {
            Logger.LogDebug($"{nameof(SolveLogMapper)}.{nameof(MapToDomain)}");
            if (dto is null) throw new ArgumentNullException(nameof(dto), "DTO object cannot be null.");

            // The solve type arrives as text holding the enum's integer value; for example, "2"
            // becomes SolveRequest value 2. Text that is not a number makes Conversions.ToInteger
            // throw InvalidCastException.
            var Result = new DomainSolveLog((DomainSolveRequest)Conversions.ToInteger(dto.SolveType));

            Result.Failed = dto.Failed;
            Result.User = dto.User;
            // Each time is first passed through SolveHistoryUtils.FormatSolveLogDateTime. The
            // result is then converted by Conversions.ToDate, which throws InvalidCastException
            // when it cannot read a date.
            Result.StartTime = Conversions.ToDate(SolveHistoryUtils.FormatSolveLogDateTime(dto.StartTime));
            Result.FinishTime = Conversions.ToDate(SolveHistoryUtils.FormatSolveLogDateTime(dto.FinishTime));
            // The duration is rounded to two decimals on the way in; for example, 12.3456 becomes
            // 12.35. MapToDto does not round.
            Result.SolveTime = Math.Round(Convert.ToDouble(dto.SolveTime), 2);
            Result.ProjectFileName = dto.ProjectFileName;
            Result.SolvedFilePath = dto.SolvedFilePath;
            Result.ExportFBX = dto.ExportFBX;
            Result.ExportIFC = dto.ExportIFC;
            Result.ExportXray = dto.ExportXray;
            Result.Mirror = dto.Mirror;
            Result.ExecuteRoutines = dto.ExecuteRoutines;
            Result.ExportPDF = dto.ExportPDF;
            Result.OptionSet = dto.OptionSet;

            // Items are appended to the lists of the new SolveLog, so its constructor must create
            // SelectedOptions and both failure-message lists.
            if (dto.SelectedOptions is not null)
            {
                foreach (var item in dto.SelectedOptions)
                {
                    // The factory may return null for an option. Such options are skipped, so the
                    // domain list can be shorter than the DTO list.
                    var optSelCls = GarbeRen.Common.OptSelFactory.CreateOptSel(item);
                    if (optSelCls is not null)
                    {
                        Result.SelectedOptions.Add(optSelCls);
                    }
                }
            }

          
            if (dto.RevitFailureMessages is not null)
            {
                foreach (var item in dto.RevitFailureMessages)
                {
                    var failureMessageCls = failureMessageModelMapper.MapToDomain(item);
                    Result.RevitFailureMessages.Add(failureMessageCls);
                }
            }
            if (dto.GarbeRenFailureMessages is not null)
            {
                foreach (var item in dto.GarbeRenFailureMessages)
                {
                    var failureMessageCls = failureMessageMapper.MapToDomain(item);
                    Result.GarbeRenFailureMessages.Add(failureMessageCls);
                }
            }

            return Result;
        }

        public SolveLogRevitDto MapToDto(DomainSolveLog domain)
        {
            Logger.LogDebug($"{nameof(SolveLogMapper)}.{nameof(MapToDto)}");
            if (domain is null) throw new ArgumentNullException(nameof(domain), "Domain object cannot be null.");

            // This is the reverse of MapToDomain: the enum is turned into its integer and then
            // into text, so value 2 becomes "2".
            var Result = new SolveLogRevitDto(Conversions.ToString(Convert.ToInt32(domain.SolveType)));

            Result.Failed = domain.Failed;
            Result.User = domain.User;
            // Each time goes out as text via Conversions.ToString and is then passed through
            // SolveLog.ParseSolveLogDateTime, whose result is stored.
            Result.StartTime = GarbeRen.Revit.Models.SolveLog.ParseSolveLogDateTime(Conversions.ToString(domain.StartTime));
            Result.FinishTime = GarbeRen.Revit.Models.SolveLog.ParseSolveLogDateTime(Conversions.ToString(domain.FinishTime));
            Result.SolveTime = Conversions.ToDouble(domain.SolveTime.ToString());
            Result.ProjectFileName = domain.ProjectFileName;
            Result.SolvedFilePath = domain.SolvedFilePath;
            Result.ExportFBX = domain.ExportFBX;
            Result.ExportIFC = domain.ExportIFC;
            Result.ExportXray = domain.ExportXray;
            Result.Mirror = domain.Mirror;
            Result.ExecuteRoutines = domain.ExecuteRoutines;
            Result.ExportPDF = domain.ExportPDF;
            Result.OptionSet = domain.OptionSet;

            if (domain.SelectedOptions is not null)
            {
                foreach (var item in domain.SelectedOptions)
                {
                    // Unlike MapToDomain, no null filter is applied here: every option is passed
                    // to CreateOptSelDto and its result is added as returned.
                    Result.SelectedOptions.Add(GarbeRen.Common.OptSelFactory.CreateOptSelDto(item));
                }
            }
            if (domain.RevitFailureMessages is not null)
            {
                foreach (var item in domain.RevitFailureMessages)
                {
                    var failureMessageDto = failureMessageModelMapper.MapToDto(item);
                    Result.RevitFailureMessages.Add(failureMessageDto);
                }
            }
            if (domain.GarbeRenFailureMessages is not null)
            {
                foreach (var item in domain.GarbeRenFailureMessages)
                {
                    var failureMessageDto = failureMessageMapper.MapToDto(item);
                    Result.GarbeRenFailureMessages.Add(failureMessageDto);
                }
            }

            return Result;
        }
    }
}
