' Helpers shared by the solve workflow: finding solve output drawings that are already open,
' changing and restoring command-line system variables around a solve, saving the user's option
' choices, and saving a modified drawing. HandleProgression and RestoreSystemVariables work as a
' pair, passing two backup integers through the caller. The restore treats 0 and Int32.MaxValue as
' meaning nothing needs writing. SaveIfModified expects the drawing it saves to already be the
' active document.
Imports System.Windows
Imports System.Windows.Threading
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Windows
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Aec.Project
Imports GarbeRen.Acad.Common.HandleException
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Common.Views
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.Views
Imports GarbeRen.Logging
Imports Application = Autodesk.AutoCAD.ApplicationServices.Core.Application

Public Class SolveCommonService
    Public Function PromptCloseOpenSolveFiles _
    (prj As Project, xrefFiles As List(Of FileModel)) As MessageBoxResult
        LogService._logger.LogDebug($"{NameOf(SolveCommonService)}.{NameOf(PromptCloseOpenSolveFiles)}")

        Dim result As MessageBoxResult = MessageBoxResult.None
        Dim SolveFile As String
        For Each Xref In xrefFiles
            ' Solve output path for the xref, e.g. category folder C:\P\Elements and name Wall
            ' give C:\P\Elements\<SolvedCategory>\Wall<SolvedExtension>.dwg; it is compared
            ' case-insensitively with each open document's name.
            SolveFile = prj.GetFullPath(Xref.Category) &
                                  "\" & GarbeRenDefaults.SolvedCategory & "\" & Xref.Name &
                                  GarbeRenDefaults.SolvedExtension & ".dwg"
            For Each doc As Document In Application.DocumentManager
                If doc.Name.ToLower = SolveFile.ToLower Then
                    result = MessageBox.Show("Solve File(s) open, would you like to close them?", "Solve File Open", MessageBoxButton.YesNo, MessageBoxImage.Exclamation)
                    Exit For
                End If
            Next
            ' Any answer is nonzero, while None is 0, so the user is asked at most once however
            ' many solve files are open, and None comes back when none are open.
            If CInt(result) <> 0 Then Exit For
        Next
        Return result
    End Function

    Public Sub HandleProgression(v As SolveDrawing, ByRef ClipPromptLines_bk As Int32, ByRef statusBarAutoWrap_bk As Int32, ByRef spp As SolveProjectProgress)
        LogService._logger.LogDebug($"{NameOf(SolveCommonService)}.{NameOf(HandleProgression)}")

        ' The progress window is shown modeless only when ShowProgression is off. When it is on,
        ' the command-line settings are backed up and zeroed instead, and the backups are left
        ' untouched in the other branch.
        If Not v.ShowProgression Then
            Application.ShowModelessWindow(spp)
        Else
            ClipPromptLines_bk = CInt(Application.GetSystemVariable("CLIPROMPTLINES"))
            'SysVar STATUSBARAUTOWRAP is obsolete and may not be present
            Try
                statusBarAutoWrap_bk = CInt(Application.GetSystemVariable("STATUSBARAUTOWRAP"))
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                ' Int32.MaxValue marks the variable as unavailable, so neither this method nor
                ' RestoreSystemVariables writes it.
                statusBarAutoWrap_bk = Int32.MaxValue
                LogService._logger.LogWarning("Can't Get SystemVariable: STATUSBARAUTOWRAP")
            End Try

            Application.SetSystemVariable("CLIPROMPTLINES", 0)
            If statusBarAutoWrap_bk <> Int32.MaxValue Then
                Application.SetSystemVariable("STATUSBARAUTOWRAP", 0)
            End If
        End If
    End Sub

    Public Sub RestoreSystemVariables(ClipPromptLines_bk As Int32, statusBarAutoWrap_bk As Int32)
        LogService._logger.LogDebug($"{NameOf(SolveCommonService)}.{NameOf(RestoreSystemVariables)}")

        ' A backup of 0 means either nothing was captured or the original value was already 0,
        ' which is what HandleProgression set, so skipping the write leaves the right value in
        ' both cases.
        If ClipPromptLines_bk <> 0 Then
            Application.SetSystemVariable("CLIPROMPTLINES", ClipPromptLines_bk)
        End If
        If statusBarAutoWrap_bk <> Int32.MaxValue AndAlso statusBarAutoWrap_bk <> 0 Then
            Application.SetSystemVariable("STATUSBARAUTOWRAP", statusBarAutoWrap_bk)
        End If
    End Sub

    Public Sub SaveUserSelections(lspecfileUser As String, OptPacks As List(Of OptPackage),
                                   OptSels As List(Of OptSel), v As SolveDrawing)
        LogService._logger.LogDebug($"{NameOf(SolveCommonService)}.{NameOf(SaveUserSelections)}")

        GarbeRenXml.SaveUserOptPacks(lspecfileUser, OptPacks)
        GarbeRenXml.SaveUserOptSels(lspecfileUser, OptSels)
        GarbeRenXml.SaveUserSolveSetting(lspecfileUser, "EnableOptPackages", v.SelOptsControl.EnableOptPackages)
        GarbeRenXml.SaveUserMirrorSel(lspecfileUser, v.Mirror)
        GarbeRenXml.SaveUserShowProgressionSel(lspecfileUser, v.ShowProgression)
    End Sub

    Public Sub SaveIfModified(docTmp As Document, db As Database)
        LogService._logger.LogDebug($"{NameOf(TortetorSolveProjectCommand)}.{NameOf(SaveIfModified)}")

        ' DBMOD is read for the active document, which is why the caller activates docTmp first. A
        ' nonzero value means unsaved changes, so unmodified drawings are not saved.
        Dim DBMOD As Object = Application.GetSystemVariable("DBMOD")
        If Convert.ToInt16(DBMOD) <> 0 Then
            If Application.DocumentManager.MdiActiveDocument.IsReadOnly Then
                Throw New SaveDrawingException("The current drawing is read-only and cannot be saved: " & Application.DocumentManager.MdiActiveDocument.Name)
            End If
            ' The save goes to the active document's own file name in the current DWG format,
            ' using the security parameters of the passed db rather than docTmp's.
            Using Application.DocumentManager.MdiActiveDocument.LockDocument
                docTmp.Database.SaveAs(Application.DocumentManager.MdiActiveDocument.Name, True, DwgVersion.Current, db.SecurityParameters)
            End Using
        End If
    End Sub
End Class
