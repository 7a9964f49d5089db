' Converts solve routine records between the persisted DTO form and the domain model in both
' directions, copying the same seven fields each way. The two enum fields travel as integers in
' the DTO and are cast back to the domain enums on the way in, so the numeric values of those
' enums are what gets stored. Both methods throw ArgumentNullException on a null argument.
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces
Imports GarbeRen.Common.Models

Public Class AcadSolveRoutineMapper
    Implements IMapper(Of AcadSolveRoutine, AcadSolveRoutineDto)

    Public Function MapToDomain(dto As AcadSolveRoutineDto) As AcadSolveRoutine Implements IMapper(Of AcadSolveRoutine, AcadSolveRoutineDto).MapToDomain
        If dto Is Nothing Then
            Throw New ArgumentNullException("dto", "DTO object cannot be null.")
        End If

        ' CType from an integer does not check the value against the enum, so an unknown number
        ' such as 99 passes through as an undefined Trigger or Action rather than failing.
        Dim result As AcadSolveRoutine = New AcadSolveRoutine() With {
            .Trigger = CType(dto.Trigger, AcadSolveRoutine.SolveRoutineTrigger),
            .Action = CType(dto.Action, AcadSolveRoutine.SolveRoutineAction),
            .ActionString = dto.ActionString,
            .ExecutePostMirror = dto.ExecutePostMirror,
            .Rule = dto.Rule,
            .IsEnabled = dto.IsEnabled,
            .GUID = dto.GUID
        }

        Return result
    End Function

    Public Function MapToDto(domain As AcadSolveRoutine) As AcadSolveRoutineDto Implements IMapper(Of AcadSolveRoutine, AcadSolveRoutineDto).MapToDto
        If domain Is Nothing Then
            Throw New ArgumentNullException("domain", "Domain object cannot be null.")
        End If

        Dim dto As AcadSolveRoutineDto = New AcadSolveRoutineDto() With {
            .Trigger = CInt(domain.Trigger),
            .Action = CInt(domain.Action),
            .ActionString = domain.ActionString,
            .ExecutePostMirror = domain.ExecutePostMirror,
            .Rule = domain.Rule,
            .IsEnabled = domain.IsEnabled,
            .GUID = domain.GUID
        }

        Return dto
    End Function
End Class
