' Converts a solve item, which pairs a source file with an option set plus a validity flag,
' between domain and DTO forms. The file goes through FileModelMapper and the option set through
' OptSetMapper, which in turn maps each selection and links its group. Either nested object may be
' missing.
Imports GarbeRen.Common.Models
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces

Public Class SolveItemMapper
    Implements IMapper(Of SolveItem, SolveItemDto)

    Private ReadOnly _optSetMapper As IMapper(Of OptSet, OptSetDto)
    Private ReadOnly _fileModelMapper As IMapper(Of FileModel, FileModelDto)

    Public Sub New()
        _optSetMapper = New OptSetMapper()
        _fileModelMapper = New FileModelMapper()
    End Sub

    Public Function MapToDomain(dto As SolveItemDto) As SolveItem Implements IMapper(Of SolveItem, SolveItemDto).MapToDomain
        If dto Is Nothing Then Throw New ArgumentNullException(NameOf(dto), "DTO object cannot be null.")
        Dim item As New SolveItem()
        ' Each nested object is mapped only when present, because OptSetMapper throws
        ' ArgumentNullException on null. A missing one stays as the new SolveItem leaves it.
        If dto.SourceFile IsNot Nothing Then
            item.SourceFile = _fileModelMapper.MapToDomain(dto.SourceFile)
        End If
        If dto.OptSet IsNot Nothing Then
            item.OptSet = _optSetMapper.MapToDomain(dto.OptSet)
        End If
        ' IsValid is copied as is and is not worked out from whether the file or the option set is
        ' present.
        item.IsValid = dto.IsValid
        Return item
    End Function

    Public Function MapToDto(domain As SolveItem) As SolveItemDto Implements IMapper(Of SolveItem, SolveItemDto).MapToDto
        If domain Is Nothing Then Throw New ArgumentNullException(NameOf(domain), "Domain object cannot be null.")
        Dim itemDto As New SolveItemDto()
        If domain.SourceFile IsNot Nothing Then
            itemDto.SourceFile = _fileModelMapper.MapToDto(domain.SourceFile)
        End If
        If domain.OptSet IsNot Nothing Then
            itemDto.OptSet = _optSetMapper.MapToDto(domain.OptSet)
        End If
        itemDto.IsValid = domain.IsValid
        Return itemDto
    End Function

End Class
