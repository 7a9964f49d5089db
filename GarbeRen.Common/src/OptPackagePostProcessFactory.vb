Imports GarbeRen.Common.Models
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces

' Factory for linking references in OptPackage domain object and OptPackageDto DTO
Public Class OptPackagePostProcessFactory

    ''' <summary>
    ''' Rebuilds the package's group from the DTO. The group's OptPackages are new objects
    ''' mapped from the DTO's group, so this package is not one of them.
    ''' </summary>
    Public Shared Sub LinkOptPackageReferences(domain As OptPackage, dto As OptPackageDto)

        ' Exit if the domain object is not available
        If domain Is Nothing Then Exit Sub

        ' Exit if the data is not available
        If dto Is Nothing Then Exit Sub

        ' Create mapper for OptPackageGroup
        Dim optPackageGroupMapper As IMapper(Of OptPackageGroup, OptPackageGroupDto)
        optPackageGroupMapper = New OptPackageGroupMapper()

        ' Nested map OptPackageGroup
        domain.OptPackageGroup = Nothing
        ' Cleared first, so a DTO without a group leaves the package with none, even if one
        ' was set before.
        If dto.OptPackageGroup IsNot Nothing Then
            domain.OptPackageGroup = optPackageGroupMapper.MapToDomain(dto.OptPackageGroup)
            OptPackageGroupPostProcessingFactory.LinkOptPackageGroupReferences(domain.OptPackageGroup, dto.OptPackageGroup)
        End If

    End Sub

    ' Link references in OptPackageDto from OptPackage domain object
    Public Shared Sub LinkOptPackageReferences(dto As OptPackageDto, domain As OptPackage)

        ' Exit if the domain object is not available
        If domain Is Nothing Then Exit Sub

        ' Exit if the data is not available
        If dto Is Nothing Then Exit Sub

        ' Create mapper for OptPackageGroup
        Dim optPackageGroupMapper As IMapper(Of OptPackageGroup, OptPackageGroupDto)
        optPackageGroupMapper = New OptPackageGroupMapper()

        ' Nested map OptPackageGroup
        dto.OptPackageGroup = Nothing
        ' Same reset on the DTO side: no domain group means no DTO group.
        If domain.OptPackageGroup IsNot Nothing Then
            dto.OptPackageGroup = optPackageGroupMapper.MapToDto(domain.OptPackageGroup)
            OptPackageGroupPostProcessingFactory.LinkOptPackageGroupReferences(dto.OptPackageGroup, domain.OptPackageGroup)
        End If

    End Sub

End Class
