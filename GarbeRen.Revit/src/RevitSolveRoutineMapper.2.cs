/*
 * Converts solve routine settings between the domain model and its DTO. Phase and routine type are
 * enums in the domain and plain integers in the DTO, converted by casts in both directions; the
 * other settings are copied as they are. Both directions apply the same Dynamo script rule, so the
 * relative-path flag comes out true for a path that starts with a dot, whichever way the data
 * travels.
 */
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
using System;

namespace GarbeRen.Revit
{
    public class RevitSolveRoutineMapper : IMapper<RevitSolveRoutine, RevitSolveRoutineDto>
    {
        public RevitSolveRoutineMapper() { }

        public RevitSolveRoutine MapToDomain(RevitSolveRoutineDto dto)
        {
            Logger.LogDebug($"{nameof(RevitSolveRoutineMapper)}.{nameof(MapToDomain)}");
            if (dto == null)
            {
                throw new ArgumentNullException(nameof(dto), "DTO object cannot be null.");
            }

            // Casting an integer that matches no enum member does not throw. The value is kept as
            // an unnamed enum value, and MapToDto casts it back to the same integer.
            var routine = new RevitSolveRoutine()
            {
                SortOrder = dto.SortOrder,
                SolvePhase = (RevitSolveRoutine.SolveRoutinePhase)dto.SolvePhase,
                RoutineType = (RevitSolveRoutine.SolveRoutineType)dto.RoutineType,
                RoutinePath = dto.RoutinePath,
                IsRelativePath = dto.IsRelativePath,
                Rule = dto.Rule,
                IsEnabled = dto.IsEnabled,
                GUID = dto.GUID,
            };

            // A Dynamo script path starting with "." is always marked relative, whatever the
            // stored flag says. A null or empty path keeps the stored flag.
            if (dto.RoutineType == (int)RevitSolveRoutine.SolveRoutineType.DynamoScript &&
                !string.IsNullOrEmpty(dto.RoutinePath) &&
                Operators.CompareString(Conversions.ToString(dto.RoutinePath[0]), ".", false) == 0)
                routine.IsRelativePath = true;

            return routine;
        }

        public RevitSolveRoutineDto MapToDto(RevitSolveRoutine domain)
        {
            Logger.LogDebug($"{nameof(RevitSolveRoutineMapper)}.{nameof(MapToDto)}");
            if (domain == null)
            {
                throw new ArgumentNullException(nameof(domain), "Domain object cannot be null.");
            }

            var dto = new RevitSolveRoutineDto()
            {
                SortOrder = domain.SortOrder,
                SolvePhase = (int)domain.SolvePhase,
                RoutineType = (int)domain.RoutineType,
                RoutinePath = domain.RoutinePath,
                IsRelativePath = domain.IsRelativePath,
                Rule = domain.Rule,
                IsEnabled = domain.IsEnabled,
                GUID = domain.GUID,
            };

            // Applies the same rule as MapToDomain to the outgoing DTO. For example, a
            // DynamoScript with path ".\scripts\run.dyn" and IsRelativePath false is written with
            // IsRelativePath true, while "C:\scripts\run.dyn" keeps false. Only the first
            // character is compared, using a binary comparison.
            if (domain.RoutineType == RevitSolveRoutine.SolveRoutineType.DynamoScript &&
                !string.IsNullOrEmpty(domain.RoutinePath) &&
                Operators.CompareString(Conversions.ToString(domain.RoutinePath[0]), ".", false) == 0)
                dto.IsRelativePath = true;

            return dto;
        }
    }
}
