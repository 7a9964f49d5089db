Imports System.Windows

Imports GarbeRen.Acad.BP2LSA.DI
Imports GarbeRen.Acad.BP2LSA.ViewModel

Namespace Views
Partial Public Class OptionCodeRemapDlg

	''' <summary>
	''' The view model receives this window so its commands can set DialogResult and close it.
	''' </summary>
	Public Sub New(ByVal oldCodes As List(Of String), ByVal msgBoxService As IMessageBoxService)
		InitializeComponent()

		DataContext = New OptionCodeRemapViewModel(Me, oldCodes, msgBoxService)
	End Sub

End Class
End Namespace
