' Converts an option package group between OptPackageGroup and OptPackageGroupDto. It copies the
' sort order, name and selection flags, and converts the optional color through a nested
' SolidColorBrushModelMapper. The packages and the default package are not handled here;
' OptPackageGroupPostProcessingFactory fills them in, and OptPackageGroupFactory runs it after
' each mapping.
Imports GarbeRen.Common.Models
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces

' Mapper for OptPackageGroup domain object and OptPackageGroupDto DTO
Public Class OptPackageGroupMapper
    Implements IMapper(Of OptPackageGroup, OptPackageGroupDto)

    ''' <summary>
    ''' Built once per mapper and reused in both directions for the Color property.
    ''' </summary>
    Private ReadOnly solidColorBrushModelMapper As IMapper(Of SolidColorBrushModel, SolidColorBrushModelDto)

    Public Sub New()
        solidColorBrushModelMapper = New SolidColorBrushModelMapper()
    End Sub

    ' Map from OptPackageGroupDto to OptPackageGroup domain object
    Public Function MapToDomain(dto As OptPackageGroupDto) As OptPackageGroup Implements IMapper(Of OptPackageGroup, OptPackageGroupDto).MapToDomain
        ' A null DTO throws here; OptPackageGroupFactory filters out Nothing before calling.
        If dto Is Nothing Then Throw New ArgumentNullException(NameOf(dto), "DTO object cannot be null.")

        ' Create optPackageGroup
        Dim optPackageGroup As New OptPackageGroup With {
            .Sort = dto.Sort,
            .Name = dto.Name,
            .MultiSel = dto.MultiSel,
            .RequireSel = dto.RequireSel
        }

        ' Map Color if present
        If dto.Color IsNot Nothing Then
            ' When the DTO has no color, Color keeps whatever value a new OptPackageGroup starts
            ' with.
            optPackageGroup.Color = solidColorBrushModelMapper.MapToDomain(dto.Color)
        End If

        Return optPackageGroup
    End Function

    ' Map from OptPackageGroup domain object to OptPackageGroupDto
    Public Function MapToDto(domain As OptPackageGroup) As OptPackageGroupDto Implements IMapper(Of OptPackageGroup, OptPackageGroupDto).MapToDto
        If domain Is Nothing Then Throw New ArgumentNullException(NameOf(domain), "Domain object cannot be null.")

        ' Create OptPackageGroupDto
        Dim dto As New OptPackageGroupDto With {
            .Sort = domain.Sort,
            .Name = domain.Name,
            .MultiSel = domain.MultiSel,
            .RequireSel = domain.RequireSel
        }

        ' Map Color if present
        If domain.Color IsNot Nothing Then
            ' Likewise, a missing domain color leaves the DTO's Color at its initial value.
            dto.Color = solidColorBrushModelMapper.MapToDto(domain.Color)
        End If

        Return dto

    End Function

End Class
