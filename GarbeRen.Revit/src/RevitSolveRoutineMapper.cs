/*
 * Converts solve routine settings between the domain model and the DTO, copying each property and
 * translating the phase and type enums to and from their integer values. Both directions also
 * force IsRelativePath to true for a Dynamo script whose path begins with a dot. The mapping can
 * therefore set that flag but never clears it.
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
            if (dto is null) throw new ArgumentNullException(nameof(dto), "DTO object cannot be null.");

            var Result = new RevitSolveRoutine();

            Result.SortOrder = dto.SortOrder;
            // These are plain casts, so an integer with no matching enum member is stored
            // unchanged as an undefined enum value rather than rejected.
            Result.SolvePhase = (RevitSolveRoutine.SolveRoutinePhase)dto.SolvePhase;
            Result.RoutineType = (RevitSolveRoutine.SolveRoutineType)dto.RoutineType;
            Result.RoutinePath = dto.RoutinePath;
            Result.IsRelativePath = dto.IsRelativePath;
            Result.Rule = dto.Rule;
            Result.IsEnabled = dto.IsEnabled;
            Result.GUID = dto.GUID;

            // Example: a DynamoScript with path ".\Scripts\Run.dyn" gets IsRelativePath true even
            // if the DTO said false, while "C:\Run.dyn" keeps the DTO's flag. The empty check
            // guards the index into the path. The comparison is a binary, case-sensitive match of
            // the first character against ".".
            if (dto.RoutineType == (int)RevitSolveRoutine.SolveRoutineType.DynamoScript &&
                 !string.IsNullOrEmpty(dto.RoutinePath) &&
                 Operators.CompareString(Conversions.ToString(dto.RoutinePath[0]), ".", false) == 0)
            {
                Result.IsRelativePath = true;
            }

            return Result;
        }

        public RevitSolveRoutineDto MapToDto(RevitSolveRoutine domain)
        {
            Logger.LogDebug($"{nameof(RevitSolveRoutineMapper)}.{nameof(MapToDto)}");
            if (domain is null) throw new ArgumentNullException(nameof(domain), "Domain object cannot be null.");

            var Result = new RevitSolveRoutineDto();

            Result.SortOrder = domain.SortOrder;
            Result.SolvePhase = (int)domain.SolvePhase;
            Result.RoutineType = (int)domain.RoutineType;
            Result.RoutinePath = domain.RoutinePath;
            Result.IsRelativePath = domain.IsRelativePath;
            Result.Rule = domain.Rule;
            Result.IsEnabled = domain.IsEnabled;
            Result.GUID = domain.GUID;

            if (domain.RoutineType == RevitSolveRoutine.SolveRoutineType.DynamoScript &&
                !string.IsNullOrEmpty(domain.RoutinePath) &&
                Operators.CompareString(Conversions.ToString(domain.RoutinePath[0]), ".", false) == 0)
            {
                Result.IsRelativePath = true;
            }

            return Result;
        }
    }
}
