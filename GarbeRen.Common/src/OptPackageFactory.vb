Imports GarbeRen.Common.Models
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces

' Factory for creating OptPackage domain and DTO objects
Public Class OptPackageFactory

    ' Create OptPackage domain object from OptPackageDto
    Public Shared Function CreateOptPackage(dto As OptPackageDto) As OptPackage
        ' Return nothing if the data is not available
        If dto Is Nothing Then Return Nothing
        ' Map
        Dim mapper As IMapper(Of OptPackage, OptPackageDto) = New OptPackageMapper
        ' Mapping fills name, flag, color and selections. The link step then rebuilds the
        ' parent package group from dto.OptPackageGroup.
        Dim domain = mapper.MapToDomain(dto)
        ' Post process
        OptPackagePostProcessFactory.LinkOptPackageReferences(domain, dto)
        ' Return
        Return domain
    End Function

    ' Create OptPackageDto from OptPackage domain object
    Public Shared Function CreateOptPackage(domain As OptPackage) As OptPackageDto
        ' Return nothing if the data is not available
        If domain Is Nothing Then Return Nothing
        ' Map
        Dim mapper As IMapper(Of OptPackage, OptPackageDto) = New OptPackageMapper
        ' Shares its name with the overload above. An OptPackage argument selects this one,
        ' and it returns a DTO.
        Dim dto = mapper.MapToDto(domain)
        ' Post process
        OptPackagePostProcessFactory.LinkOptPackageReferences(dto, domain)
        ' Return
        Return dto
    End Function

End Class
