' Converts one part of an option rule, namely its display text, optional option selection, part
' type and temporary flag, between domain and DTO forms. The selection is mapped with OptSelMapper
' alone and no group linking follows, so a part's selection comes back with no group.
Imports GarbeRen.Common.Models
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces

Public Class RulePartMapper
    Implements IMapper(Of RulePart, RulePartDto)

    Private ReadOnly _optSelMapper As IMapper(Of OptSel, OptSelDto)

    Public Sub New()
        _optSelMapper = New OptSelMapper()
    End Sub

    Public Function MapToDomain(dto As RulePartDto) As RulePart Implements IMapper(Of RulePart, RulePartDto).MapToDomain
        If dto Is Nothing Then Throw New ArgumentNullException(NameOf(dto), "DTO object cannot be null.")
        Dim part As New RulePart()
        part.DisplayText = dto.DisplayText
        If dto.OptSel IsNot Nothing Then
            part.OptSel = _optSelMapper.MapToDomain(dto.OptSel)
        End If
        ' The DTO stores the part type as an integer and the domain as the RulePartType enum.
        ' CType casts without checking, so an integer with no matching member is kept unchanged.
        part.PartType = CType(dto.PartType, RulePart.RulePartType)
        part.IsTmp = dto.IsTmp
        Return part
    End Function

    Public Function MapToDto(domain As RulePart) As RulePartDto Implements IMapper(Of RulePart, RulePartDto).MapToDto
        If domain Is Nothing Then Throw New ArgumentNullException(NameOf(domain), "Domain object cannot be null.")
        Dim dto As New RulePartDto()
        dto.DisplayText = domain.DisplayText
        If domain.OptSel IsNot Nothing Then
            dto.OptSel = _optSelMapper.MapToDto(domain.OptSel)
        End If
        dto.PartType = CType(domain.PartType, Integer)
        dto.IsTmp = domain.IsTmp
        Return dto
    End Function

End Class
