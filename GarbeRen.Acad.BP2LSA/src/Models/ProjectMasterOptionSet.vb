' Plain data shapes for a numbered, described option set and its named options, with no change
' notification.
Imports System.Collections.Generic
Imports System.ComponentModel

Namespace Models
Public Class ProjectMasterOptionSet
    Public Property OptionSetID() As Integer
    Public Property Description() As String
    ''' <summary>
    ''' Options is Nothing until it is assigned.
    ''' </summary>
    Public Property Options() As List(Of ProjectMasterOptionSetOpt)
End Class

Public Class ProjectMasterOptionSetOpt
    Public Property OptionName() As String
    Public Property Description() As String
End Class
End Namespace
