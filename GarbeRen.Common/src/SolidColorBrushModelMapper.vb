' Copies the single SolidColorBrush property between SolidColorBrushModel and its DTO, throwing on
' null input in either direction.
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces

Public Class SolidColorBrushModelMapper
    Implements IMapper(Of SolidColorBrushModel, SolidColorBrushModelDto)

    Public Function MapToDomain(dto As SolidColorBrushModelDto) As SolidColorBrushModel Implements IMapper(Of SolidColorBrushModel, SolidColorBrushModelDto).MapToDomain
        If dto Is Nothing Then Throw New ArgumentNullException(NameOf(dto), "DTO object cannot be null.")
        Dim domain As New SolidColorBrushModel()
        domain.SolidColorBrush = dto.SolidColorBrush
        Return domain
    End Function

    ''' <summary>
    ''' MapToDto is Private, so it can be reached only through an IMapper(Of SolidColorBrushModel,
    ''' SolidColorBrushModelDto) reference, not through a variable typed as this class.
    ''' </summary>
    Private Function MapToDto(domain As SolidColorBrushModel) As SolidColorBrushModelDto Implements IMapper(Of SolidColorBrushModel, SolidColorBrushModelDto).MapToDto
        If domain Is Nothing Then Throw New ArgumentNullException(NameOf(domain), "Domain object cannot be null.")
        Dim dto As New SolidColorBrushModelDto()
        dto.SolidColorBrush = domain.SolidColorBrush
        Return dto
    End Function

End Class
