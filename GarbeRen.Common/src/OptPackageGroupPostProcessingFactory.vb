Imports GarbeRen.Common.Models
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces

' Links package references for OptPackageGroup domain object and OptPackageGroupDto DTO
Public Class OptPackageGroupPostProcessingFactory

    ' Link option references for OptionPackageLink
    Public Shared Sub LinkOptPackageGroupReferences(domain As OptPackageGroup, dto As OptPackageGroupDto)

        ' Exit if the domain object is not available
        If domain Is Nothing Then Exit Sub

        ' Exit if the data is not available
        If dto Is Nothing Then Exit Sub

        ' Create mapper for OptPackage
        Dim mapper As IMapper(Of OptPackage, OptPackageDto) = New OptPackageMapper

        ' Loop through all options in result
        If dto.OptPackages IsNot Nothing Then
            ' Uses the plain OptPackageMapper, not OptPackageFactory, so each package's group
            ' is not rebuilt here. That would loop between group and package. The back link is
            ' set by hand instead.
            For Each optPackageDto In dto.OptPackages
                ' Get OptPackage
                Dim optPackage As OptPackage = mapper.MapToDomain(optPackageDto)
                optPackage.OptPackageGroup = domain  ' Set reference back to parent
                ' Add to OptPackageGroup collection
                domain.OptPackages.Add(optPackage)
            Next
        End If

        ' The default is taken from the IsDefault flag on the mapped packages. When
        ' dto.DefaultPackage is Nothing, DefaultPackage keeps its previous value.
        If dto.DefaultPackage IsNot Nothing Then
            domain.DefaultPackage = domain.OptPackages.FirstOrDefault(Function(p) p.IsDefault)
        End If

    End Sub

    ' Link option references for OptionPackageLink
    Public Shared Sub LinkOptPackageGroupReferences(dto As OptPackageGroupDto, domain As OptPackageGroup)

        ' Exit if the domain object is not available
        If domain Is Nothing Then Exit Sub

        ' Exit if the data is not available
        If dto Is Nothing Then Exit Sub

        ' Create map for OptPackage
        Dim mapper As IMapper(Of OptPackage, OptPackageDto) = New OptPackageMapper

        ' Loop through all options in result
        If domain.OptPackages IsNot Nothing Then
            For Each optPackage In domain.OptPackages
                ' Get OptPackageDto
                Dim optPackageDto As OptPackageDto = mapper.MapToDto(optPackage)
                optPackageDto.OptPackageGroup = dto  ' Set reference back to parent
                ' Add to OptPackageGroup collection
                dto.OptPackages.Add(optPackageDto)
            Next
        End If

        ' Matched by Name, so packages sharing a name resolve to the first one. Other
        ' IsDefault flags are not cleared and keep the values the mapper copied.
        If domain.DefaultPackage IsNot Nothing Then
            ' Update default selection
            dto.DefaultPackage = dto.OptPackages?.FirstOrDefault(Function(p) p.Name = domain.DefaultPackage.Name)
            If dto.DefaultPackage IsNot Nothing Then dto.DefaultPackage.IsDefault = True
        End If

    End Sub

End Class
