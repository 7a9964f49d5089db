' Builds a complete option selection in either direction. OptSelMapper copies the flat fields
' first, then OptSelPostProcessFactory attaches the mapped group, and finally each checked-from
' package is converted with OptPackageMapper and appended in source order. Null input returns
' Nothing here instead of throwing like the mappers it calls.
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.Common.Models
Imports GarbeRen.DataIsolation.Interfaces

Public Class OptSelFactory

    Public Shared Function CreateOptSel(dto As OptSelDto) As OptSel
        If dto Is Nothing Then Return Nothing
        Dim selMapper As IMapper(Of OptSel, OptSelDto) = New OptSelMapper()
        Dim result = selMapper.MapToDomain(dto)
        ' Group linking has to follow MapToDomain, because OptSelMapper always leaves the group as
        ' Nothing.
        OptSelPostProcessFactory.LinkOptSelReferences(result, dto)

        If dto.CheckedFromPackages IsNot Nothing Then
            Dim packageMapper As IMapper(Of OptPackage, OptPackageDto) = New OptPackageMapper()
            For Each dtoPackage In dto.CheckedFromPackages
                Dim domainPackage = packageMapper.MapToDomain(dtoPackage)
                result.CheckedFromPackages.Add(domainPackage)
            Next
        End If

        Return result
    End Function

    Public Shared Function CreateOptSelDto(domain As OptSel) As OptSelDto
        If domain Is Nothing Then Return Nothing
        Dim selMapper As IMapper(Of OptSel, OptSelDto) = New OptSelMapper()
        Dim resultDto = selMapper.MapToDto(domain)
        ' The overload is picked by argument order: with the DTO first, the DTO's group is filled
        ' from the domain object.
        OptSelPostProcessFactory.LinkOptSelReferences(resultDto, domain)

        If domain.CheckedFromPackages IsNot Nothing Then
            Dim packageMapper As IMapper(Of OptPackage, OptPackageDto) = New OptPackageMapper()
            For Each package In domain.CheckedFromPackages
                Dim packageDto = packageMapper.MapToDto(package)
                resultDto.CheckedFromPackages.Add(packageDto)
            Next
        End If

        Return resultDto
    End Function
End Class
