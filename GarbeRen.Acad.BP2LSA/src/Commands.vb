' Registers an AutoCAD command that logs its use and opens the Bp2LsaDlg window modally, but only
' when the license validator held by MyPlugin allows it; any exception is passed to MyPlugin's
' critical handler.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports GarbeRen.Common.QLM
Imports GarbeRen.Logging

Public Class Commands

    Public Sub New()
    End Sub


    ''' <summary>
    ''' The Session flag runs the command in the application context instead of a single document's.
    ''' </summary>
    <CommandMethod("tortetorBP2LSA", CommandFlags.Session)>
    Public Sub tortetorBP2LSA()
        Try

            ' This relies on MyPlugin.Initialize having already set thisApp and lv.
            If LicenseTools.IsBP2LSA(MyPlugin.thisApp.lv) Then
                LogService._logger.LogEvent("Migrate - BP2LSA", Nothing)

                Dim window As Views.Bp2LsaDlg = New Views.Bp2LsaDlg()
                window.ShowDialog()
            Else

            End If
        Catch ex As System.Exception
            MyPlugin.thisApp.LogCriticalException(String.Format("Unhandled exception in {0}", "tortetorBP2LSA"), ex)
        End Try
    End Sub


End Class
