' Copies a file option's conditions onto an already mapped target, in the direction chosen by
' overload, and points each copied condition back at that target option. Each condition goes
' through FileOptCondMapper only, so its FileOpt is set here by hand instead of being mapped
' again.
Imports GarbeRen.DataIsolation.Interfaces

Public Class FileOptPostProcessFactory
    Public Shared Sub LinkFileOptReferences(domain As Models.FileOpt, dto As DataIsolation.DTOs.FileOptDto)
        If domain Is Nothing OrElse dto Is Nothing Then Exit Sub

        If dto.Conditions Is Nothing Then Exit Sub

        Dim condMapper As IMapper(Of Models.FileOptCond, DataIsolation.DTOs.FileOptCondDto) = New FileOptCondMapper()
        ' Conditions are appended, not replaced, so linking the same pair twice doubles the list;
        ' two source conditions become two new entries in source order.
        dto.Conditions.ForEach(Sub(condDto)
                                   Dim condition As Models.FileOptCond = condMapper.MapToDomain(condDto)
                                   condition.FileOpt = domain
                                   domain.Conditions.Add(condition)
                               End Sub)
    End Sub

    Public Shared Sub LinkFileOptReferences(dto As DataIsolation.DTOs.FileOptDto, domain As Models.FileOpt)
        If dto Is Nothing OrElse domain Is Nothing Then Exit Sub
        If domain.Conditions Is Nothing Then Exit Sub

        Dim condMapper As IMapper(Of Models.FileOptCond, DataIsolation.DTOs.FileOptCondDto) = New FileOptCondMapper()
        For Each cond In domain.Conditions
            Dim condDto As DataIsolation.DTOs.FileOptCondDto = condMapper.MapToDto(cond)
            condDto.FileOpt = dto
            dto.Conditions.Add(condDto)
        Next
    End Sub
End Class
