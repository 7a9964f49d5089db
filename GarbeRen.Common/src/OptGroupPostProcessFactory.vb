Imports GarbeRen.Common.Models
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces


' Links option selection references for OptGroup domain object and OptGroupDto DTO
Public Class OptGroupPostProcessFactory

    ' Link option references for OptionLink
    Public Shared Sub LinkOptGroupReferences(domain As OptGroup, dto As OptGroupDto)

        ' Selections are appended to domain.OptSels, so the group must already have that
        ' collection. Running this twice on one group adds every option a second time.
        If domain Is Nothing OrElse domain.OptSels Is Nothing Then Exit Sub

        ' Exit sub if the data is not available
        If dto Is Nothing Then Exit Sub

        ' Create map for OptSel
        Dim mapper As IMapper(Of OptSel, OptSelDto) = New OptSelMapper

        ' Loop through all options in result
        If dto.OptSels IsNot Nothing Then
            For Each optSelDto In dto.OptSels
                ' Get OptSel
                Dim optSel As OptSel = mapper.MapToDomain(optSelDto)
                ' The back link points at the group being filled, not at any parent object
                ' held by the DTO.
                optSel.OptGroup = domain   ' Set reference back to parent
                ' Add to OptGroup collection
                domain.OptSels.Add(optSel)
            Next
        End If

        domain.DefaultSel = Nothing
        If dto.DefaultSel IsNot Nothing Then
            ' The default comes from the IsDefault flag on the mapped selections, not from
            ' mapping dto.DefaultSel. If no selection is flagged, DefaultSel stays Nothing.
            domain.DefaultSel = domain.OptSels.FirstOrDefault(Function(s) s.IsDefault)
        End If

    End Sub

    ' Link option references for OptionLink
    Public Shared Sub LinkOptGroupReferences(dto As OptGroupDto, domain As OptGroup)

        ' Exit sub if the data is not available
        If dto Is Nothing OrElse dto.OptSels Is Nothing Then Exit Sub ' Something wrong

        ' Exit sub if the data is not available
        If domain Is Nothing Then Exit Sub

        ' Create map for OptSel
        Dim mapper As IMapper(Of OptSel, OptSelDto) = New OptSelMapper

        ' Loop through all options in result
        If domain.OptSels IsNot Nothing Then
            For Each optSel In domain.OptSels
                ' Get OptSelDto
                Dim optSelDto As OptSelDto = mapper.MapToDto(optSel)
                optSelDto.OptGroup = dto  ' Set reference back to parent
                ' Add to OptGroup collection
                dto.OptSels.Add(optSelDto)
            Next
        End If

        ' Reset DefaultSel
        dto.DefaultSel = Nothing
        ' Here the default is matched by Code and all flags are cleared first, so only the
        ' matched DTO ends up flagged. Example: A flagged, domain default B gives only B
        ' flagged.
        If domain.DefaultSel IsNot Nothing Then
            ' Set all existing selections to false
            dto.OptSels.ToList.ForEach(Sub(s) s.IsDefault = False)
            ' Update default selection
            dto.DefaultSel = dto.OptSels.FirstOrDefault(Function(s) s.Code = domain.DefaultSel.Code)
            If dto.DefaultSel IsNot Nothing Then dto.DefaultSel.IsDefault = True
        End If

    End Sub

End Class
