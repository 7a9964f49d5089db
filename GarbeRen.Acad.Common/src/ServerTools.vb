' Polls a shared dispatch queue folder for work on AutoCAD idle events. Each call claims and runs
' at most one job, and it keeps a LastPing heartbeat in a per-session log.xml. OnIdle reads the
' queue path and global priority from the server settings, refreshes the heartbeat, and asks
' DispatchTools for the next note. It then dispatches the note into the session folder and routes
' it by job type to SolveTools or PublishTools. Success ends in CompleteJob and failure in
' FailJob; each is followed by an HTML notification email, and a failure to send that email is
' only logged. After a lot job, OpenDefaultProject defers a document reset and project switch to a
' later idle event.
Imports Autodesk.AecBase
Imports Autodesk.AutoCAD.ApplicationServices
Imports Application = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports System.Text
Imports System.Linq
Imports System.Net.Mail
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports System.IO
Imports System.Xml.Serialization
Imports System.Xml.Linq
Imports System.Xml
Imports System.Drawing.Printing
Imports GarbeRen.Logging

Public Module ServerTools
    ''' <summary>
    ''' The signature fits an EventHandler. Every step below sits behind the queue-folder check, so
    ''' a missing or unreachable queue makes the call a no-op.
    ''' </summary>
    Public Sub OnIdle(ByVal sender As Object, ByVal e As EventArgs)
        Dim dispatchQueue As New DirectoryInfo(GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.DispatchQueueFolderSettingName))
        Dim priority As GlobalPriority
        Try
            ' A missing or non-numeric setting falls back to no priority.
            priority = CInt(GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.GlobalPrioritySettingName))
        Catch ex As Exception
            ' This warning repeats on every call for as long as the setting stays invalid.
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            priority = GlobalPriority.No_priority
        End Try

        If dispatchQueue.Exists Then
            ' log.xml and the dispatched job both live in this session folder, which is passed to
            ' DispatchJob further down.
            Dim serverSessionDispatchFolder As DirectoryInfo = DispatchTools.GetServerSessionDispatchDir(dispatchQueue, True)
            Dim serverLogFile As New FileInfo($"{serverSessionDispatchFolder.FullName}\log.xml")
            Dim xDoc As XDocument

            Try
                ' A new log gets a GarbeRen root with a LastPing attribute and an empty Jobs
                ' element.
                If Not serverLogFile.Exists Then
                    xDoc = New XDocument(New XDeclaration("1.0", Nothing, Nothing))
                    xDoc.Add(New XElement("GarbeRen"))
                    xDoc.Root.Add(New XAttribute("LastPing", DateTime.Now.ToString))
                    xDoc.Root.Add(New XElement("Jobs"))
                    Using writer As StreamWriter = File.CreateText(serverLogFile.FullName)
                        xDoc.Save(writer)
                    End Using
                Else
                    ' The read stream is disposed before any rewrite, so the StreamWriter below
                    ' does not collide with an open read handle on the same file.
                    Using fs2 As FileStream = New FileStream(serverLogFile.FullName, FileMode.Open, FileAccess.Read, FileShare.Read)
                        xDoc = XDocument.Load(fs2)
                    End Using

                    ' A log that exists but has no LastPing attribute gets one added and saved
                    ' right away.
                    If xDoc.Root.Attribute("LastPing") Is Nothing Then
                        xDoc.Root.Add(New XAttribute("LastPing", DateTime.Now.ToString))

                        Using w As StreamWriter = New StreamWriter(serverLogFile.FullName)
                            xDoc.Save(w)
                        End Using
                    Else
                        ' CDate and DateTime.Now.ToString both use the current culture, so a value
                        ' written here parses back on the same machine.
                        Dim d As DateTime = CDate(xDoc.Root.Attribute("LastPing").Value)
                        ' The rewrite is throttled. If the last ping was at 10:00:00, a call at
                        ' 10:00:20 (20 s) writes nothing, while a call at 10:00:31 (31 s > 30)
                        ' saves a new timestamp.
                        If DateTime.Now.Subtract(d).TotalSeconds > 30 Then
                            xDoc.Root.Attribute("LastPing").Value = DateTime.Now.ToString

                            Using w As StreamWriter = New StreamWriter(serverLogFile.FullName)
                                xDoc.Save(w)
                            End Using
                        End If
                    End If
                End If
            Catch ex As UnauthorizedAccessException
                ' Only this exception type is caught here. Returning before GetNextDispatchNote
                ' means a session whose folder is denied takes no job, while any other heartbeat
                ' exception propagates out of OnIdle.
                LogService._logger.LogInformation("Access to the folder was intentionally denied by the server.")
                'release the folder
                Return
            End Try

            ' The priority read above is passed through unchanged, and Nothing here ends the call.
            Dim note As DispatchNote = DispatchTools.GetNextDispatchNote(ServerType.AutoCAD, dispatchQueue, priority)

            If note IsNot Nothing Then
                Try
                    ' When DispatchJob returns False, the note is neither completed nor failed and
                    ' no email is sent.
                    If DispatchTools.DispatchJob(note, serverSessionDispatchFolder) Then
                        ' ucServer may be Nothing, hence the guard. The flag is cleared on both
                        ' the success and the failure path.
                        If psServer.ucServer IsNot Nothing Then psServer.ucServer.IsProcessing = True

                        If note.JobType = JobType.Lot Then
                            ' The returned paths are listed as links in the body and also passed
                            ' to SendMail.
                            Dim outputFiles As List(Of String) = SolveTools.SolveLotJob(note)

                            ' OpenDefaultProject only registers an idle handler, so the email goes
                            ' out before the documents are reset.
                            OpenDefaultProject()

                            Try
                                Dim body As New StringBuilder
                                body.AppendLine($"<b>{note.JobType.ToString} Job Complete: </b>{note.JobName}<br /><br />")
                                ' Spaces become %20 because the href is unquoted and would
                                ' otherwise end at the first space. A folder such as
                                ' \\srv\Jobs\Lot 12 gives href=\\srv\Jobs\Lot%2012, while the link
                                ' text keeps the original path.
                                body.AppendLine($"<b>Job Folder: </b><br /><a href={note.JobDirectory.FullName.Replace(" ", "%20")}>{note.JobDirectory.FullName}</a><br /><br />")

                                If outputFiles.Count > 0 Then
                                    body.AppendLine("<b>Output Files:</b><br />")

                                    For Each outputFile As String In outputFiles
                                        body.AppendLine($"<a href={outputFile.Replace(" ", "%20")}>{outputFile}</a><br />")
                                    Next
                                End If

                                ' Stays False when the setting is missing or cannot be converted
                                ' to a Boolean.
                                Dim emailUseSSL As Boolean = False
                                Try
                                    emailUseSSL = CBool(GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.EmailUseSSLSettingName))
                                Catch ex As Exception
                                    LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                                End Try

                                ' Mail errors are caught by the surrounding Try and only logged,
                                ' so a completed job still reaches CompleteJob.
                                Tools.SendMail(GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.EmailAddressSettingName),
                                               note.NotifyEmailAddress,
                                               $"{note.JobType.ToString} Complete: {note.JobName}",
                                               body.ToString, outputFiles,
                                               GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.EmailServerNameSettingName),
                                               GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.EmailPortSettingName),
                                               GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.EmailPasswordSettingName),
                                               emailUseSSL)
                            Catch ex As Exception
                                LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                            End Try
                        ElseIf note.JobType = JobType.MasterSet Then
                            ' Master jobs send no email.
                            SolveTools.SolveMasterJob(note)
                        ElseIf note.JobType = JobType.PublishAcad Then
                            ' Guarantees at least two open documents before publishing. With one
                            ' open, a single blank document is added; with none, two are added.
                            While Application.DocumentManager.Count <= 1
                                Application.DocumentManager.Add("")
                            End While

                            Dim errorMessage As String = ""
                            Dim outputFile As String = PublishTools.PublishJob(note, errorMessage)
                            ' An empty result turns PublishJob's error text into an exception. The
                            ' outer handler then passes that text to FailJob and sends the failure
                            ' mail.
                            If String.IsNullOrEmpty(outputFile) Then Throw New Exception(errorMessage)

                            Try
                                Dim body As New StringBuilder

                                body.AppendLine($"<b>{note.JobType.ToString} Job Complete: </b>{note.JobName}<br /><br />")
                                body.AppendLine($"<b>Published File: </b><br /><a href={outputFile.Replace(" ", "%20")}>{outputFile}</a><br /><br />")

                                Dim emailUseSSL As Boolean = False
                                Try
                                    emailUseSSL = CBool(GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.EmailUseSSLSettingName))
                                Catch ex As Exception
                                    LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                                End Try

                                Tools.SendMail(GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.EmailAddressSettingName),
                                               note.NotifyEmailAddress,
                                               $"{note.JobType.ToString} Complete: {note.JobName}",
                                               body.ToString, Nothing,
                                               GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.EmailServerNameSettingName),
                                               GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.EmailPortSettingName),
                                               GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.EmailPasswordSettingName),
                                               emailUseSSL)
                            Catch ex As Exception
                                LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                            End Try
                        End If

                        ' Job types other than the three handled above run nothing but are still
                        ' cleared and completed here.
                        If psServer.ucServer IsNot Nothing Then psServer.ucServer.IsProcessing = False

                        DispatchTools.CompleteJob(note, dispatchQueue)
                    End If
                Catch ex As Exception
                    ' Exceptions from DispatchJob, the solvers, the publisher or CompleteJob all
                    ' land here, and the note is failed with ex.Message.
                    LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                    If psServer.ucServer IsNot Nothing Then psServer.ucServer.IsProcessing = False
                    DispatchTools.FailJob(note, dispatchQueue, ex.Message)

                    Try
                        Dim body As New StringBuilder

                        ' The failure mail carries only the job name and folder, not the error
                        ' text given to FailJob.
                        body.AppendLine($"<b>{note.JobType.ToString} Job Failed: </b>{note.JobName}<br /><br />")
                        body.AppendLine($"<b>Job Folder: </b><br /><a href={note.JobDirectory.FullName.Replace(" ", "%20")}>{note.JobDirectory.FullName}</a><br /><br />")

                        Dim emailUseSSL As Boolean = False
                        Try
                            emailUseSSL = CBool(GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.EmailUseSSLSettingName))
                        Catch ex2 As Exception
                            LogService._logger.LogWarning($"Error Details: {ex2.Message} | StackTrace: {ex2.StackTrace}")
                        End Try

                        Tools.SendMail(GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.EmailAddressSettingName),
                                       note.NotifyEmailAddress,
                                       $"{note.JobType.ToString} Failed: {note.JobName}",
                                       body.ToString, Nothing,
                                       GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.EmailServerNameSettingName),
                                       GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.EmailPortSettingName),
                                       GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.EmailPasswordSettingName),
                                       emailUseSSL)
                    Catch ex2 As Exception
                        LogService._logger.LogWarning($"Error Details: {ex2.Message} | StackTrace: {ex2.StackTrace}")
                    End Try
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only logs START and END when the DefaultProject setting is empty or names a missing file.
    ''' Otherwise the real work is deferred to the next idle event.
    ''' </summary>
    Private Sub OpenDefaultProject()
        LogService._logger.LogInformation($"{NameOf(ServerTools)}.{NameOf(OpenDefaultProject)} START")
        Dim projectPath As String = GarbeRenDefaults.GetAcadSetting(GarbeRenDefaults.ServerSectionName, GarbeRenDefaults.DefaultProjectSettingName)
        If Not String.IsNullOrEmpty(projectPath) AndAlso File.Exists(projectPath) Then
            ' The handler is declared as Nothing first so the lambda can refer to itself when
            ' unhooking.
            Dim handler As EventHandler = Nothing
            handler = Sub(s As Object, ev As EventArgs)
                          ' Unhooking first makes the handler one-shot, even if the body below
                          ' throws.
                          RemoveHandler Application.Idle, handler
                          Try
                              ' ToList takes a snapshot because closing documents changes the
                              ' collection being enumerated. Every open document is discarded
                              ' without saving.
                              For Each d As Autodesk.AutoCAD.ApplicationServices.Document In Application.DocumentManager.Cast(Of Autodesk.AutoCAD.ApplicationServices.Document)().ToList()
                                  d.CloseAndDiscard()
                              Next
                              Dim doc As Autodesk.AutoCAD.ApplicationServices.Document =
                                  Application.DocumentManager.Add("")
                              Application.DocumentManager.MdiActiveDocument = doc
                              ' The path is wrapped in quotes so spaces survive, and vbCr submits
                              ' the command like pressing Enter.
                              Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication.ActiveDocument.SendCommand("_AECSETCURRENTPROJECT """ & projectPath & """" & vbCr)

                          Catch ex As Exception
                              LogService._logger.LogWarning($"OpenDefaultProject deferred failed: {ex.Message} | StackTrace: {ex.StackTrace}")
                          End Try
                      End Sub
            AddHandler Application.Idle, handler
        End If

        ' END is logged as soon as the handler is registered, before the deferred reset has run.
        LogService._logger.LogInformation($"{NameOf(ServerTools)}.{NameOf(OpenDefaultProject)} END")
    End Sub
End Module
