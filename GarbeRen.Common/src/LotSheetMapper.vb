Imports GarbeRen.Common.Models
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces

' Mapper for LotSheet domain object and LotSheetDto DTO with nested FileModel
Public Class LotSheetMapper
    Implements IMapper(Of LotSheet, LotSheetDto)

    ''' <summary>
    ''' One file model mapper is created per LotSheetMapper and serves both directions for every
    ''' call on this instance.
    ''' </summary>
    Private ReadOnly fileModelMapper As IMapper(Of FileModel, FileModelDto)

    Public Sub New()
        fileModelMapper = New FileModelMapper()
    End Sub

    ' Map from LotSheetDto to LotSheet domain object
    Public Function MapToDomain(dto As LotSheetDto) As LotSheet Implements IMapper(Of LotSheet, LotSheetDto).MapToDomain
        ' A null DTO is an error here, while the factories in this namespace return Nothing
        ' for null input.
        If dto Is Nothing Then Throw New ArgumentNullException(NameOf(dto), "DTO object cannot be null.")

        ' Create lotsheet
        Dim LotSheet = New LotSheet()

        LotSheet.Sort = dto.Sort
        LotSheet.Layout = dto.Layout
        LotSheet.Rule = dto.Rule

        ' Map FileModel if present
        If dto.FileModel IsNot Nothing Then
            ' Skipped when the DTO has no file model, so the new LotSheet keeps the FileModel
            ' value from New LotSheet() rather than getting an empty model.
            LotSheet.FileModel = fileModelMapper.MapToDomain(dto.FileModel)
        End If

        Return LotSheet
    End Function

    ' Map from LotSheet domain object to LotSheetDto
    Public Function MapToDto(domain As LotSheet) As LotSheetDto Implements IMapper(Of LotSheet, LotSheetDto).MapToDto
        If domain Is Nothing Then Throw New ArgumentNullException(NameOf(domain), "Domain object cannot be null.")

        ' Create lotsheetDto
        Dim LotSheetDto = New LotSheetDto()

        LotSheetDto.Sort = domain.Sort
        LotSheetDto.Layout = domain.Layout
        LotSheetDto.Rule = domain.Rule

        ' Map FileModel if present
        If domain.FileModel IsNot Nothing Then
            ' Same rule going out: no file model on the domain side means none is set on the
            ' DTO.
            LotSheetDto.FileModel = fileModelMapper.MapToDto(domain.FileModel)
        End If

        Return LotSheetDto
    End Function

End Class
