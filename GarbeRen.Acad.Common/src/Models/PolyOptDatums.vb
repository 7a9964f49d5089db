Imports Autodesk.AutoCAD.DatabaseServices

Namespace Models
    Partial Public Class PolyOpt
        ''' <summary>
        ''' The origin and destination datums its conditions name, found by handle in the working
        ''' drawing. A copy solve keeps them when it clears the boundary.
        ''' </summary>
        Public ReadOnly Property Datums As List(Of PolyOptDatum)
            Get
                Dim list As New List(Of PolyOptDatum)
                If Conditions Is Nothing Then Return list
                For Each cond In Conditions
                    For Each handle In {cond.OriginHandle, cond.DestinationHandle}
                        If String.IsNullOrEmpty(handle) Then Continue For
                        Dim id = DwgTools.GetObjectIdByHandle(handle)
                        If id.IsValid Then list.Add(New PolyOptDatum With {.ID = id})
                    Next
                Next
                Return list
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One datum of a PolyOpt.
    ''' </summary>
    Public Class PolyOptDatum
        Public Property ID As ObjectId
    End Class
End Namespace
