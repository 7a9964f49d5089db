' Converts a failure message between DTO and domain form, carrying only its stack trace and
' message text.
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces
Imports GarbeRen.Common.Models

Public Class FailureMessageMapper
    Implements IMapper(Of FailureMessage, FailureMessageDto)


    Public Function MapToDomain(dto As FailureMessageDto) As FailureMessage Implements IMapper(Of FailureMessage, FailureMessageDto).MapToDomain
        If dto Is Nothing Then
            Throw New ArgumentNullException("dto", "DTO object cannot be null.")
        End If

        ' The domain type is built through its constructor, whose argument order is stack trace
        ' then message; swapping them here would exchange the two texts without any error.
        Return New FailureMessage(dto.StackTrace, dto.Message)
    End Function

    Public Function MapToDto(domain As FailureMessage) As FailureMessageDto Implements IMapper(Of FailureMessage, FailureMessageDto).MapToDto
        If domain Is Nothing Then
            Throw New ArgumentNullException("domain", "Domain object cannot be null.")
        End If

        Dim dto As FailureMessageDto = New FailureMessageDto() With {
            .StackTrace = domain.StackTrace,
            .Message = domain.Message
        }

        Return dto
    End Function
End Class
