' Turns sets of output flags into the readable format lists shown in job summaries. Each public
' function maps its flags to labels in a fixed order, and both pass the result to one private
' joiner, so an empty selection reads as "None" rather than a blank string.
Namespace Models
Friend Module MultifamilyFormatText

    Friend Const NoneText As String = "None"

    Friend Function PublishFormats(isDwf As Boolean,
                                   isDwfx As Boolean,
                                   isPdf As Boolean) As String

        Dim formats As New List(Of String)

        If isDwf Then formats.Add("DWF")
        If isDwfx Then formats.Add("DWFx")
        If isPdf Then formats.Add("PDF")

        Return Join(formats)

    End Function

    Friend Function ExportFormats(exportFbx As Boolean,
                                  exportIfc As Boolean,
                                  exportXray As Boolean,
                                  isCloudModel As Boolean) As String

        Dim formats As New List(Of String)

        If exportFbx Then formats.Add("FBX")
        If exportIfc Then formats.Add("IFC")
        ' The parameter is named for Xray, but the label shown is "Connect".
        If exportXray Then formats.Add("Connect")
        If isCloudModel Then formats.Add("Cloud Model")

        Return Join(formats)

    End Function

    Private Function Join(formats As List(Of String)) As String
        ' Example: all flags False gives "None"; only DWF and PDF set gives "DWF, PDF".
        If formats.Count = 0 Then Return NoneText
        Return String.Join(", ", formats)
    End Function

End Module
End Namespace
