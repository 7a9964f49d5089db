' Converts an option rule between its domain and DTO forms by walking its list of parts and
' handing each one to the RulePartMapper created in the constructor. Each mapped part is appended
' in the order it is read, so part order is kept in both directions.
Imports GarbeRen.Common.Models
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces

Public Class OptRuleMapper
    Implements IMapper(Of OptRule, OptRuleDto)

    Private ReadOnly _rulePartMapper As IMapper(Of RulePart, RulePartDto)

    Public Sub New()
        _rulePartMapper = New RulePartMapper()
    End Sub

    Public Function MapToDomain(dto As OptRuleDto) As OptRule Implements IMapper(Of OptRule, OptRuleDto).MapToDomain
        If dto Is Nothing Then Throw New ArgumentNullException(NameOf(dto), "DTO object cannot be null.")
        Dim domain As New OptRule()
        ' An empty Parts list yields a rule with no parts; each part's option selection comes back
        ' without a group, because RulePartMapper skips group linking.
        For Each part In dto.Parts
            Dim optRulePart = _rulePartMapper.MapToDomain(part)
            domain.Parts.Add(optRulePart)
        Next
        Return domain
    End Function

    Public Function MapToDto(domain As OptRule) As OptRuleDto Implements IMapper(Of OptRule, OptRuleDto).MapToDto
        If domain Is Nothing Then Throw New ArgumentNullException(NameOf(domain), "Domain object cannot be null.")
        Dim dto As New OptRuleDto()
        For Each part In domain.Parts
            Dim dtoSet = _rulePartMapper.MapToDto(part)
            dto.Parts.Add(dtoSet)
        Next
        Return dto
    End Function

End Class
