' Contracts for showing a message box and overriding the mouse cursor, so view models need not
' call UI APIs directly.
Imports System.Windows.Forms

Namespace DI
	Public Interface IMessageBoxService
		Function Show(text As String, caption As String, buttons As MessageBoxButtons) As DialogResult
	End Interface

	Public Interface IMouseService
		Sub OverrideCursor(cur As System.Windows.Input.Cursor)
	End Interface

End Namespace
