' Code-behind for the main dialog. It creates the message-box and mouse services and passes them,
' together with the window, to a Bp2LsaViewModel that becomes the DataContext. Help opens a help
' window without blocking. WakeUp focuses the window through its dispatcher.
Imports Autodesk.AutoCAD.ApplicationServices.Application
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Forms
Imports System.Windows.Threading

Imports GarbeRen.Acad.BP2LSA.DI
Imports GarbeRen.Acad.BP2LSA.ViewModel

Namespace Views
Partial Public Class Bp2LsaDlg

	Public MsgBoxService As MessageBoxService
	Public MouseSer As MouseService

	Public Sub New()
		InitializeComponent()
		MsgBoxService = New MessageBoxService
		MouseSer = New MouseService

		Me.DataContext = New Bp2LsaViewModel(Me, MsgBoxService, MouseSer)
	End Sub

#Region "Help"

	Private Sub Help_Click(sender As Object, e As RoutedEventArgs)
		Dim dlg As New Help
		dlg.Show()
	End Sub

#End Region

#Region "Wake Up Invoke"

	Private Delegate Sub WakeUpDelegate()

	Private Sub WakeUpInvoke()
		Me.Focus()
	End Sub

	Public Sub WakeUp()
		' Invoke blocks the caller until Focus has run on the UI thread at Background priority.
		ProgressBar1.Dispatcher.Invoke(New WakeUpDelegate(AddressOf WakeUpInvoke), DispatcherPriority.Background, New Object() {})
	End Sub
#End Region

End Class
End Namespace
