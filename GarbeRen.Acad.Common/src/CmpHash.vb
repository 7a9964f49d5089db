''' <summary>
''' One keyed table of a HashWatch (components, customs, basement, large, suppressed).
''' </summary>
Public Class CmpHash
    Inherits Hashtable
End Class
