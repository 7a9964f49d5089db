' Watches key-down messages so a running loop can notice Escape: Escape sets bCanceled, and, when
' cancelCommand is true, also sends a cancel to the active document.
Imports Autodesk.AutoCAD.ApplicationServices

Public Class MyMessageFilter
   Implements System.Windows.Forms.IMessageFilter

   Public Sub New()
      Me.bCanceled = False
      Me.cancelCommand = False
   End Sub

   Public Const WM_KEYDOWN As Integer = &H100
   ''' <summary>
   ''' Set on Escape and never reset here, so callers read it and clear it themselves.
   ''' </summary>
   Public bCanceled As Boolean
   Public cancelCommand As Boolean

   'Returns true for every key press, and turns bCanceled variable to True when the escape key has been pressed
   Private Function IMessageFilter_PreFilterMessage(ByRef m As System.Windows.Forms.Message) As Boolean Implements System.Windows.Forms.IMessageFilter.PreFilterMessage
      If (m.Msg = WM_KEYDOWN) Then
         ' Masking with KeyCode drops modifier bits, so Shift+Escape still counts as Escape.
         Dim keyPressed As System.Windows.Forms.Keys = (CType(CInt(m.WParam), System.Windows.Forms.Keys) And System.Windows.Forms.Keys.KeyCode)

         If (m.Msg = WM_KEYDOWN AndAlso keyPressed = System.Windows.Forms.Keys.Escape) Then
            Me.bCanceled = True
            If Me.cancelCommand Then
               Dim acApp As Object
               acApp = Application.AcadApplication
               ' Late-bound COM call that sends an argumentless AutoLISP (command) plus Enter,
               ' cancelling the running command.
               acApp.ActiveDocument.SendCommand("(command)" & vbCr)
            End If
         End If

         ' True drops every key-down, not just Escape, so none reach their window.
         Return True
      End If

      Return False
   End Function

End Class
