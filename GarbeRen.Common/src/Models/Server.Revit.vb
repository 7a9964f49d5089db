Imports System.Runtime.Serialization

Namespace Models

    Partial Public Class Server

        ''' <summary>
        ''' Whether the server takes QC option-set jobs. Revit servers of this version do, and say so
        ''' in their server file; the file of an older server lacks the member and reads False.
        ''' </summary>
        <DataMember>
        Public Property HasQcOptionSets As Boolean

        <OnSerializing>
        Private Sub MarkQcOptionSets(context As StreamingContext)
            If _ServerType = GarbeRen.Common.ServerType.Revit Then HasQcOptionSets = True
        End Sub

    End Class

End Namespace
