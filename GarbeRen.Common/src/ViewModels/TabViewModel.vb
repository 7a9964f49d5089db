' Describes one tab for a tab strip or list: its header text, the UI element shown as its content,
' and whether it is the selected tab. ReviewSubmitTabViewModel keeps IsSelected in step with its
' SelectedTab. Every setter raises its change notification through the inherited
' RaisePropertyChanged, even when the assigned value equals the current one.
Imports GarbeRen.Common.Helpers

Namespace ViewModels
    Public Class TabViewModel
        Inherits ObjectBase

        Private _header As String
        Private _content As Windows.UIElement
        Private _isSelected As Boolean

        Public Sub New()

        End Sub

        Public Property Header As String
            Get
                Return _header
            End Get
            Set(value As String)
                _header = value
                RaisePropertyChanged("Header")
            End Set
        End Property

        Public Property Content As Windows.UIElement
            Get
                Return _content
            End Get
            Set(value As Windows.UIElement)
                _content = value
                RaisePropertyChanged("Content")
            End Set
        End Property

        Public Property IsSelected As Boolean
            Get
                Return _isSelected
            End Get
            Set(value As Boolean)
                _isSelected = value
                RaisePropertyChanged("IsSelected")
            End Set
        End Property

    End Class
End Namespace
