' Fills in a condition's FileOpt after its plain fields are mapped, with the overload choosing the
' direction: (domain, dto) builds the domain side, (dto, domain) the DTO side. The option is
' mapped fresh and given its own conditions, so those are new objects separate from the condition
' passed in.
Imports GarbeRen.DataIsolation.Interfaces

Public Class FileOptCondPostProcessFactory
    Public Shared Sub LinkFileOptCondReferences(domain As Models.FileOptCond, dto As DataIsolation.DTOs.FileOptCondDto)
        If domain Is Nothing OrElse dto Is Nothing Then Exit Sub

        Dim optMapper As IMapper(Of Models.FileOpt, DataIsolation.DTOs.FileOptDto) = New FileOptMapper()
        ' With no FileOpt on the source, the target's FileOpt is left as the mapper produced it.
        If dto.FileOpt IsNot Nothing Then
            domain.FileOpt = optMapper.MapToDomain(dto.FileOpt)
            FileOptPostProcessFactory.LinkFileOptReferences(domain.FileOpt, dto.FileOpt)
        End If
    End Sub

    Public Shared Sub LinkFileOptCondReferences(dto As DataIsolation.DTOs.FileOptCondDto, domain As Models.FileOptCond)
        If dto Is Nothing OrElse domain Is Nothing Then Exit Sub

        Dim optMapper As IMapper(Of Models.FileOpt, DataIsolation.DTOs.FileOptDto) = New FileOptMapper()
        If domain.FileOpt IsNot Nothing Then
            dto.FileOpt = optMapper.MapToDto(domain.FileOpt)
            FileOptPostProcessFactory.LinkFileOptReferences(dto.FileOpt, domain.FileOpt)
        End If
    End Sub
End Class
