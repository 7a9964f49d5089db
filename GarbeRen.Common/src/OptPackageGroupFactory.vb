Imports GarbeRen.Common.Models
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces

' Factory for creating OptPackageGroup domain and DTO objects
Public Class OptPackageGroupFactory

    ' Create OptPackageGroup domain object from OptPackageGroupDto
    Public Shared Function CreateOptPackageGroup(dto As OptPackageGroupDto) As OptPackageGroup
        ' Return nothing if the data is not available
        If dto Is Nothing Then Return Nothing
        ' Map
        Dim mapper As IMapper(Of OptPackageGroup, OptPackageGroupDto) = New OptPackageGroupMapper
        ' The mapper leaves OptPackages empty. The link step fills them from dto.OptPackages
        ' and picks the default by flag.
        Dim domain = mapper.MapToDomain(dto)
        ' Post process
        OptPackageGroupPostProcessingFactory.LinkOptPackageGroupReferences(domain, dto)
        ' Return
        Return domain
    End Function

    ' Create OptPackageGroupDto from OptPackageGroup domain object
    Public Shared Function CreateOptPackageGroup(domain As OptPackageGroup) As OptPackageGroupDto
        ' Return nothing if the data is not available
        If domain Is Nothing Then Return Nothing
        ' Map
        Dim mapper As IMapper(Of OptPackageGroup, OptPackageGroupDto) = New OptPackageGroupMapper
        ' Shares its name with the overload above. An OptPackageGroup argument selects this
        ' one, and it returns a DTO whose packages and default are resolved by name.
        Dim dto = mapper.MapToDto(domain)
        ' Post process
        OptPackageGroupPostProcessingFactory.LinkOptPackageGroupReferences(dto, domain)
        ' Return
        Return dto
    End Function

End Class
