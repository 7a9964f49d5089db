''' <summary>
''' Groups a Performer with five separate CmpHash instances. Each CmpHash is constructed in the
''' constructor, so none of the fields is Nothing after construction.
''' </summary>
Public Class HashWatch
    Sub New(performer As Performer)
        Me.Performer = performer
        Me.CmpHash = New CmpHash
        Me.CustomsHash = New CmpHash
        Me.BasementHash = New CmpHash
        Me.LargeHash = New CmpHash
        Me.SuppressHash = New CmpHash
    End Sub
    Public Performer As Performer
    Public CmpHash As CmpHash
    Public CustomsHash As CmpHash
    Public BasementHash As CmpHash
    Public LargeHash As CmpHash
    Public SuppressHash As CmpHash
End Class
