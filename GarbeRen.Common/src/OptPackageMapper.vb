Imports GarbeRen.Common.Models
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces

' Mapper for OptPackage domain object and OptPackageDto DTO with nested OptSels and Color
Public Class OptPackageMapper
    Implements IMapper(Of OptPackage, OptPackageDto)

    Private ReadOnly solidColorBrushModelMapper As IMapper(Of SolidColorBrushModel, SolidColorBrushModelDto)

    Public Sub New()
        ' One color mapper serves both directions on this instance.
        solidColorBrushModelMapper = New SolidColorBrushModelMapper()
    End Sub

    ' Map from OptPackageDto to OptPackage domain object
    Public Function MapToDomain(dto As OptPackageDto) As OptPackage Implements IMapper(Of OptPackage, OptPackageDto).MapToDomain
        If dto Is Nothing Then Throw New ArgumentNullException(NameOf(dto), "DTO object cannot be null.")

        ' Create OptPackage
        Dim optPackage As New OptPackage()

        optPackage.Name = dto.Name
        optPackage.IsDefault = dto.IsDefault

        ' Map Color if present
        If dto.Color IsNot Nothing Then
            ' Color stays unset when the DTO has none.
            optPackage.Color = solidColorBrushModelMapper.MapToDomain(dto.Color)
        End If

        ' Map OptSels if present
        If dto.OptSels IsNot Nothing Then
            For Each x In dto.OptSels
                Dim optSel As OptSel
                ' The package is not passed to the factory, so these selections get no link to
                ' this package.
                optSel = OptSelFactory.CreateOptSel(x)
                optPackage.OptSels.Add(optSel)
            Next
        End If

        ' OptPackageGroup is left to OptPackagePostProcessFactory; MapToDomain alone returns a
        ' package without its group.
        Return optPackage

    End Function

    ' Map from OptPackage domain object to OptPackageDto
    Public Function MapToDto(domain As OptPackage) As OptPackageDto Implements IMapper(Of OptPackage, OptPackageDto).MapToDto
        If domain Is Nothing Then Throw New ArgumentNullException(NameOf(domain), "Domain object cannot be null.")

        ' Create OptPackageDto
        Dim dto As New OptPackageDto() With {
            .Name = domain.Name,
            .IsDefault = domain.IsDefault
        }

        ' Map Color if present
        If domain.Color IsNot Nothing Then
            dto.Color = solidColorBrushModelMapper.MapToDto(domain.Color)
        End If

        ' Map OptSels if present
        If domain.OptSels IsNot Nothing Then
            For Each x In domain.OptSels
                Dim optSelDto As OptSelDto
                ' Each selection DTO is built on its own, with no link to this package DTO.
                optSelDto = OptSelFactory.CreateOptSelDto(x)
                dto.OptSels.Add(optSelDto)
            Next
        End If

        ' The DTO's OptPackageGroup is filled later by the link step, not here.
        Return dto

    End Function

End Class
