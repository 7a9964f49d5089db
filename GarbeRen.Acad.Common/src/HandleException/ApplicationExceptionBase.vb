' Defines a small exception hierarchy for drawing and file operations. An abstract base keeps the
' message in a read-only ErrorMessage property, and five concrete exceptions for close, save, save
' XML, get files and open pass their message up to it. A single Catch on the base handles all
' five.
Namespace HandleException
    Public MustInherit Class ApplicationExceptionBase
        Inherits Exception

        ''' <summary>
        ''' Holds the same text as Exception.Message and is set once in the constructor.
        ''' </summary>
        Public ReadOnly Property ErrorMessage As String

        ''' <summary>
        ''' Protected, so only derived classes can create instances.
        ''' </summary>
        Protected Sub New(message As String)
            MyBase.New(message)
            ErrorMessage = message
        End Sub
    End Class

    Public Class CloseDrawingException
        Inherits ApplicationExceptionBase

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class SaveDrawingException
        Inherits ApplicationExceptionBase

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class SaveDrawingXMLException
        Inherits ApplicationExceptionBase

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class GetFilesException
        Inherits ApplicationExceptionBase

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class OpenDrawingException
        Inherits ApplicationExceptionBase

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class
End Namespace
