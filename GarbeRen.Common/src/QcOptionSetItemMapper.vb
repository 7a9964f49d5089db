' Converts a QC review item for an option set between domain and DTO forms. The DTO stores the
' status and review date as strings, so MapToDomain parses them with fallbacks and MapToDto
' formats them back. Option selections are mapped one by one with OptSelMapper and then given
' their groups by OptSelPostProcessFactory.
Imports System.Globalization
Imports GarbeRen.Common.Models
Imports GarbeRen.DataIsolation.DTOs
Imports GarbeRen.DataIsolation.Interfaces

Public Class QcOptionSetItemMapper
    Implements IMapper(Of QcOptionSetItem, QcOptionSetItemDto)

    Private ReadOnly _optSelMapper As IMapper(Of OptSel, OptSelDto)

    Public Sub New()
        _optSelMapper = New OptSelMapper()
    End Sub

    Public Function MapToDomain(dto As QcOptionSetItemDto) As QcOptionSetItem Implements IMapper(Of QcOptionSetItem, QcOptionSetItemDto).MapToDomain
        If dto Is Nothing Then Throw New ArgumentNullException(NameOf(dto), "DTO object cannot be null.")
        Dim item As New QcOptionSetItem()

        ' Basic properties
        item.Code = dto.Code
        item.Name = dto.Name
        item.Description = dto.Description

        ' QC-specific properties
        item.ReviewedBy = dto.ReviewedBy
        item.IsStale = dto.IsStale

        ' Parse Status enum from DTO string
        Dim parsedStatus As QcReviewStatus
        ' This TryParse overload is case-sensitive, and an unmatched, null or empty status falls
        ' back to NeedsReview. A numeric string such as "1" also parses and is cast as is, even if
        ' no member has that value.
        If [Enum].TryParse(dto.Status, parsedStatus) Then
            item.Status = parsedStatus
        Else
            item.Status = QcReviewStatus.NeedsReview
        End If

        ' Parse ReviewedDate from DTO string
        If Not String.IsNullOrWhiteSpace(dto.ReviewedDate) Then
            Dim parsedDate As DateTime
            ' Invariant culture with RoundtripKind reads back the "o" text that MapToDto writes
            ' and keeps the DateTimeKind, so a UTC time stays UTC. Text that cannot be parsed
            ' becomes MinValue.
            If DateTime.TryParse(dto.ReviewedDate, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, parsedDate) Then
                item.ReviewedDate = parsedDate
            Else
                item.ReviewedDate = DateTime.MinValue
            End If
        Else
            ' MinValue means there is no review date; MapToDto turns it back into an empty string,
            ' so an empty date survives a round trip as empty.
            item.ReviewedDate = DateTime.MinValue
        End If

        ' Map option selections
        If dto.OptSels Is Nothing Then Return item
        For Each selDto In dto.OptSels
            Dim optSelDomain = _optSelMapper.MapToDomain(selDto)
            OptSelPostProcessFactory.LinkOptSelReferences(optSelDomain, selDto)
            item.OptSels.Add(optSelDomain)
        Next

        Return item
    End Function

    Public Function MapToDto(domain As QcOptionSetItem) As QcOptionSetItemDto Implements IMapper(Of QcOptionSetItem, QcOptionSetItemDto).MapToDto
        If domain Is Nothing Then Throw New ArgumentNullException(NameOf(domain), "Domain object cannot be null.")
        Dim dto As New QcOptionSetItemDto()

        ' Basic properties
        dto.Code = domain.Code
        dto.Name = domain.Name
        dto.Description = domain.Description

        ' QC-specific properties
        dto.ReviewedBy = domain.ReviewedBy
        dto.IsStale = domain.IsStale
        ' The status is written as the member name, which the TryParse above accepts on the way
        ' back.
        dto.Status = domain.Status.ToString()

        ' Format ReviewedDate as round-trippable string, or empty if MinValue
        If domain.ReviewedDate = DateTime.MinValue Then
            dto.ReviewedDate = ""
        Else
            ' The "o" round-trip format keeps fractional seconds and the kind or offset, so
            ' parsing it back gives the same value.
            dto.ReviewedDate = domain.ReviewedDate.ToString("o", CultureInfo.InvariantCulture)
        End If

        ' Map option selections
        If domain.OptSels Is Nothing Then Return dto
        For Each sel In domain.OptSels
            Dim selDto = _optSelMapper.MapToDto(sel)
            OptSelPostProcessFactory.LinkOptSelReferences(selDto, sel)
            dto.OptSels.Add(selDto)
        Next

        Return dto
    End Function

End Class
