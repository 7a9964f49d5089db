' Publishes the sheets described by a dispatch-note XML file into one multi-sheet DWF, DWFx or
' PDF, and returns the output path. PublishJob reads the note, picks the output type and checks
' that every drawing and layout exists. It then either builds a temporary DSD from the note's
' sheet list or reuses a DSD file the note names, and publishes it. Around the publish step,
' PrepareProjectDetails swaps the project file's Details blocks for ones built from the note, and
' RestoreProjectDetails undoes this. They must be called as a pair, passing back the tuple the
' first one returns. AddProjectDetailsToDispatchNote goes the other way: it flattens the project's
' Details into the Detail records that PrepareProjectDetails later regroups.
Imports Autodesk.AutoCAD.PlottingServices
Imports System.IO
Imports GarbeRen.Common
Imports System.Management
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Aec.Project.ProjectBaseServices
Imports GarbeRen.Logging
Imports GarbeRen.Common.Models

Public Module PublishTools


    ''' <summary>
    ''' Returns the full path of the published file, or "" with ErrMsg set. A note with an
    ''' Output/Sheets element is handled from its sheet attributes; otherwise an Output/DSD element
    ''' naming an existing DSD file is used. Sheets wins when both are present.
    ''' </summary>
    Public Function PublishJob(dn As DispatchNote, ByRef ErrMsg As String) As String
        LogService._logger.LogInformation(String.Format("{0}.{1} START", "PublishTools", "PublishJob"))
        PublishJob = ""
        Dim DwfPdfName As String = ""

        Try
            ' A missing Output, Name, Location, DWF, DWFx or PDF element raises a
            ' NullReferenceException. Flag text that CBool cannot convert raises an
            ' InvalidCastException. Both land in the outer Catch, which puts the exception message
            ' into ErrMsg.
            Dim doc = XDocument.Load(dn.DispatchNoteFile.FullName)
            Dim eOutput = doc.Root.Element("Output")
            Dim sName = eOutput.Element("Name").Value
            Dim sLocation = eOutput.Element("Location").Value
            Dim bDwf As Boolean = CBool(eOutput.Element("DWF").Value)
            Dim bDwfx As Boolean = CBool(eOutput.Element("DWFx").Value)
            Dim bPdf As Boolean = CBool(eOutput.Element("PDF").Value)
            Dim sheetTypeBase As SheetType
            Dim sheetTypeExt As String = ""

            ' The flags are checked in priority order, so only the first true one counts. For
            ' example, DWF=False, DWFx=True, PDF=True gives SheetType.MultiDwfx and ".dwfx".
            If bDwf Then
                sheetTypeBase = SheetType.MultiDwf
                sheetTypeExt = ".dwf"
            ElseIf bDwfx Then
                sheetTypeBase = SheetType.MultiDwfx
                sheetTypeExt = ".dwfx"
            ElseIf bPdf Then
                sheetTypeBase = SheetType.MultiPdf
                sheetTypeExt = ".pdf"
            Else
                ErrMsg = "No output type specified (DWF, DWFx, PDF)."
                Return ""
            End If

            Dim eSheets = eOutput.Element("Sheets")
            Dim eDsdFile = eOutput.Element("DSD")

            LogService._logger.LogDebug(String.Format("{0}", "PublishJob"), New Dictionary(Of String, String) From {
                {"Name", sName},
                {"Location", sLocation},
                {"DWF", bDwf.ToString},
                {"DWFx", bDwfx.ToString},
                {"PDF", bPdf.ToString}
            })

            If eSheets IsNot Nothing Then
                Dim pm As New ProgressMeter
                ' The meter is advanced once per child element of Sheets, so its limit is that
                ' element count.
                pm.Start("Validating " & eSheets.Elements.Count & " sheets")
                pm.SetLimit(eSheets.Elements.Count)
                Dim dest As New DsdEntryCollection

                ' The Finally stops the meter even when a Return inside the loop leaves the method
                ' early.
                Try
                For Each eSheet As XElement In eSheets.Elements
                    pm.MeterProgress()
                    Dim dwgName = eSheet.Attribute("DwgName").Value
                    Dim layName = eSheet.Attribute("Layout").Value
                    Dim sheetTitle = eSheet.Attribute("Title").Value
                    ' Each drawing is read into a side database that is not bound to a document,
                    ' only to confirm the layout exists. The first missing file or layout aborts
                    ' the whole job before anything is published.
                    If File.Exists(dwgName) Then
                        Using db As New Database(False, True)
                            db.ReadDwgFile(dwgName, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
                            Using tr = db.TransactionManager.StartTransaction
                                Dim layoutDict = DirectCast(tr.GetObject(db.LayoutDictionaryId, OpenMode.ForRead), DBDictionary)
                                If Not layoutDict.Contains(layName) Then
                                    ErrMsg = "Missing layout: '" & layName & "' in " & dwgName
                                    Return ""
                                End If
                            End Using
                        End Using

                        ' An entry is built only after its drawing and layout pass the check, so
                        ' dest holds validated sheets in the note's order.
                        Dim dwgInfo As New Autodesk.AutoCAD.PlottingServices.DsdEntry
                        dwgInfo.DwgName = dwgName
                        dwgInfo.Layout = layName
                        dwgInfo.Title = sheetTitle
                        dwgInfo.Nps = ""
                        dwgInfo.NpsSourceDwg = ""

                        'Add the  dsd object to collection
                        dest.Add(dwgInfo)
                    Else
                        ErrMsg = "File not found: " & dwgName
                        Return ""
                    End If
                Next
                Finally
                pm.Stop()
                End Try
                ' The GUID keeps the temporary DSD name unique within the temp folder.
                Dim dsdFilePath As String = System.IO.Path.GetTempPath & Guid.NewGuid.ToString & ".dsd"
                ' Location and Name are joined with a backslash. For example, Location "C:\Out",
                ' Name "Set1" and PDF give "C:\Out\Set1.pdf" before Tools.IncrementFileName is
                ' applied.
                DwfPdfName = sLocation & "\" & sName & sheetTypeExt
                Tools.IncrementFileName(DwfPdfName)

                Dim dsdData As New DsdData
                dsdData.SetDsdEntryCollection(dest)
                dsdData.SheetType = sheetTypeBase
                dsdData.NoOfCopies = 1
                dsdData.DestinationName = DwfPdfName
                dsdData.WriteDsd(dsdFilePath)
                ' Rewrites the DSD written above so that each OriginalSheetPath= line carries the
                ' path from the nearest preceding DWG= line. An OriginalSheetPath line that comes
                ' before any DWG line gets an empty path. This Catch only handles AutoCAD runtime
                ' exceptions; file I/O errors reach the outer Catch and end the job.
                Try
                    Dim dwgPath As String = ""
                    Dim lines As String() = IO.File.ReadAllLines(dsdFilePath)
                    For i As Integer = 0 To lines.Length - 1
                        If lines(i).StartsWith("DWG=") Then
                            dwgPath = lines(i).Substring(4)
                        ElseIf lines(i).StartsWith("OriginalSheetPath=") Then
                            lines(i) = "OriginalSheetPath=" & dwgPath
                        End If
                    Next
                    IO.File.WriteAllLines(dsdFilePath, lines)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    LogService._logger.LogWarning(String.Format("Error Details: {0} | StackTrace: {1}", ex.Message, ex.StackTrace))
                End Try

                ' The project file is changed here, outside the Try below. An exception thrown by
                ' PrepareProjectDetails therefore skips RestoreProjectDetails and goes straight to
                ' the outer Catch.
                Dim projDetails = PrepareProjectDetails(Service.ProjectManager.CurrentProjectFileName.Path, doc)

                Try
                    'Publish the sheet set
                    Using PPD As New PlotProgressDialog(False, dest.Count, False)
                        Autodesk.AutoCAD.ApplicationServices.Core.Application.Publisher.PublishDsd(dsdFilePath, PPD)
                    End Using
                Finally
                    ' Runs even if publishing throws, so the project file gets its original
                    ' Details back in every case where preparation succeeded.
                    RestoreProjectDetails(Service.ProjectManager.CurrentProjectFileName.Path, projDetails.Item1, projDetails.Item2)
                End Try

                Try
                    System.IO.File.Delete(dsdFilePath)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    LogService._logger.LogWarning(String.Format("Error Details: {0} | StackTrace: {1}", ex.Message, ex.StackTrace))
                End Try

            ElseIf eDsdFile IsNot Nothing Then

                ' This branch validates the entries of an existing DSD the same way as the Sheets
                ' branch. The file itself is not rewritten; it is read again below for publishing.
                Dim dsdFile As New System.IO.FileInfo(eDsdFile.Value)
                Using ds As New DsdData
                    ds.ReadDsd(dsdFile.FullName)
                    Dim dsdEntries = ds.GetDsdEntryCollection
                    Dim pm As New ProgressMeter
                    pm.Start("Validating " & dsdEntries.Count & " sheets")
                    pm.SetLimit(dsdEntries.Count)
                    Try
                    ' Iterates a fresh call to GetDsdEntryCollection, while the meter limit comes
                    ' from the count of the earlier call.
                    For Each e As DsdEntry In ds.GetDsdEntryCollection
                        pm.MeterProgress()
                        If File.Exists(e.DwgName) Then
                            Using db As New Database(False, True)
                                db.ReadDwgFile(e.DwgName, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
                                Using tr = db.TransactionManager.StartTransaction
                                    Dim layoutDict = DirectCast(tr.GetObject(db.LayoutDictionaryId, OpenMode.ForRead), DBDictionary)
                                    If Not layoutDict.Contains(e.Layout) Then
                                        ErrMsg = "Missing layout: '" & e.Layout & "' in " & e.DwgName
                                        Return ""
                                    End If
                                End Using
                            End Using
                        Else
                            ErrMsg = "File not found: " & e.DwgName
                            Return ""
                        End If
                    Next
                    Finally
                    pm.Stop()
                    End Try
                End Using
                DwfPdfName = sLocation & "\" & sName & sheetTypeExt
                Tools.IncrementFileName(DwfPdfName)

                ' A temporary DSD path is handed to SolveTools.Publish and deleted afterwards.
                Dim publishFileName As String = System.IO.Path.GetTempPath & Guid.NewGuid.ToString & ".dsd"

                ' The DSD is read a second time because the validating DsdData was disposed by its
                ' Using block. The entry collection is taken before this instance is disposed too.
                Dim dsdData As New DsdData
                dsdData.ReadDsd(dsdFile.FullName)
                Dim dsdEnt As DsdEntryCollection = dsdData.GetDsdEntryCollection
                dsdData.Dispose()
                Dim projDetails = PrepareProjectDetails(Service.ProjectManager.CurrentProjectFileName.Path, doc)
                Try
                    SolveTools.Publish(publishFileName, dsdEnt, DwfPdfName, sheetTypeBase, DateTime.MinValue)
                Finally
                    RestoreProjectDetails(Service.ProjectManager.CurrentProjectFileName.Path, projDetails.Item1, projDetails.Item2)
                End Try

                Try
                    System.IO.File.Delete(publishFileName)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    LogService._logger.LogWarning(String.Format("Error Details: {0} | StackTrace: {1}", ex.Message, ex.StackTrace))
                End Try

            Else
                ' Reached only when Output has neither a Sheets nor a DSD element.
                ErrMsg = "No sheets provided."
                Return ""
            End If

        Catch ex As System.Exception
            ' Any failure returns "" with the exception message. The END log line below is written
            ' only on the success path.
            LogService._logger.LogError(String.Format("Error in {0}", "PublishJob"), ex)
            ErrMsg = ex.Message
            Return ""
        End Try

        LogService._logger.LogInformation(String.Format("{0}.{1} END", "PublishTools", "PublishJob"))
        Return DwfPdfName
    End Function


    ''' <summary>
    '''  Prepare Details in the project file.
    ''' </summary>
    ''' <param name="apjPath">The project file path.</param>
    ''' <param name="sourceDoc">The dispatch note document.</param>
    Public Function PrepareProjectDetails(apjPath As String, sourceDoc As XDocument) As (List(Of XElement), Boolean)
        ' Loads the project XML and detaches every Details element at any depth, keeping deep
        ' copies as the backup. It then groups the note's Detail elements by Category and appends
        ' one Details element per category under the first Project element. For example, two
        ' Detail records with Category "Client", Name A/Value 1 and Name B with no Value become a
        ' Details element named Client with Entry A="1" and Entry B="". The file is saved in
        ' place.
        LogService._logger.LogDebug(String.Format("{0}.{1}", "PublishTools", "PrepareProjectDetails"))

        Dim backupNodes As New List(Of XElement)
        Dim detailsExisted As Boolean = False

        Try
            ' Load the project file
            Dim apj = XDocument.Load(apjPath)
            Dim originalDetails = apj.Descendants("Details").ToList()
            If originalDetails.Any() Then
                detailsExisted = True
                ' Copies are taken before the originals are removed, so the backup does not depend
                ' on the live tree.
                backupNodes.AddRange(originalDetails.Select(Function(d) New XElement(d)))
                originalDetails.ForEach(Sub(d) d.Remove()) ' Remove existing Details from the project
            End If

            Dim detailMap As System.Collections.Generic.IEnumerable(Of System.Linq.IGrouping(Of String, XElement))
            ' Details with no Category attribute group under a Nothing key, and that group is
            ' dropped by the check below.
            detailMap = sourceDoc.Descendants("Detail").GroupBy(Function(d) d.Attribute("Category")?.Value)

            Dim eProject = apj.Descendants("Project").FirstOrDefault()
            ' Without a Project element, the old Details are still removed and the file is saved
            ' with none.
            If eProject IsNot Nothing Then
                For Each group In detailMap
                    Dim categoryName As String = group.Key
                    If Not String.IsNullOrEmpty(categoryName) Then
                        Dim newDetails As New XElement("Details", New XAttribute("Name", categoryName))
                        For Each entry In group
                            Dim entryName As String = entry.Attribute("Name")?.Value
                            Dim entryValue As String = If(entry.Attribute("Value")?.Value, "")
                            If Not String.IsNullOrEmpty(entryName) Then
                                newDetails.Add(New XElement("Entry",
                                    New XAttribute("Name", entryName),
                                    New XAttribute("Value", entryValue)))
                            End If
                        Next
                        eProject.Add(newDetails)
                    End If
                Next
            End If

            ' Only AutoCAD runtime exceptions are caught. XML or I/O errors propagate to the
            ' caller, and in that case nothing has been saved.
            apj.Save(apjPath)

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            LogService._logger.LogWarning(String.Format("Error Details: {0} | StackTrace: {1}", ex.Message, ex.StackTrace))
        End Try

        ' detailsExisted is True only if at least one Details element was found and removed.
        Return (backupNodes, detailsExisted)
    End Function


    ''' <summary>
    ''' Restore the project file to thestate before processing
    ''' </summary>
    ''' <param name="apjPath">The project file path.</param>
    ''' <param name="backupNodes">Existing details before adding new details.</param>
    ''' <param name="detailsExisted">True if details already existied.</param>
    Public Sub RestoreProjectDetails(apjPath As String, backupNodes As List(Of XElement), detailsExisted As Boolean)
        ' Loads the project file, removes every Details element, including any added by
        ' PrepareProjectDetails, and re-appends deep copies of the backups as the last children of
        ' the first Project element. Restored blocks therefore end up under Project at the end,
        ' whatever their position before. With detailsExisted False or an empty backup, the file
        ' is left with no Details at all.
        Try
            LogService._logger.LogDebug(String.Format("{0}.{1}", "PublishTools", "RestoreProjectDetails"))

            ' === Revert: Remove added <Details> and restore original if needed ===
            Dim xProject As XDocument = XDocument.Load(apjPath)
            ' Remove all <Details> blocks
            xProject.Descendants("Details").ToList().ForEach(Sub(d) d.Remove())

            ' Re-add the backed up <Details> if they existed before
            If detailsExisted AndAlso backupNodes IsNot Nothing AndAlso backupNodes.Any() Then
                Dim project = xProject.Descendants("Project").FirstOrDefault()
                If project IsNot Nothing Then
                    For Each d In backupNodes
                        project.Add(New XElement(d))
                    Next
                End If
            End If

            xProject.Save(apjPath)
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            LogService._logger.LogWarning(String.Format("Error Details: {0} | StackTrace: {1}", ex.Message, ex.StackTrace))
        End Try
    End Sub


    ''' <summary>
    ''' Adds <ProjectDetails> section to the dispatch note passed in
    ''' as xNoteRoot with all sheets having the same <ProjectDetails>.
    ''' </summary>
    ''' <param name="apjPath">Full name of the AutoCAD access project file</param>
    ''' <param name="xNoteRoot">Root element of a dispatch note document</param>
    Public Sub AddProjectDetailsToDispatchNote(apjPath As String, xNoteRoot As XElement)

        ' Flattens every Details/Entry pair in the project file into a Detail element carrying
        ' Category (the Details Name, or "" if absent), Name and Value. Entries without a Name are
        ' skipped. For example, Details Name="Client" with Entry Name="A" Value="1" becomes Detail
        ' Category="Client" Name="A" Value="1". This is the shape PrepareProjectDetails groups
        ' back into Details blocks.
        Try
            LogService._logger.LogDebug(String.Format("{0}.{1}", "PublishTools", "AddProjectDetailsToDispatchNote"))

            ' === Copy all <Details> records into dispatch note ===
            Dim xProject As XDocument = XDocument.Load(apjPath)
            Dim details = xProject.Descendants("Details")
            Dim xProjectDetails As New XElement("ProjectDetails")
            For Each detailsGroup In details
                For Each entry In detailsGroup.Elements("Entry")
                    Dim entryName As String = entry.Attribute("Name")?.Value
                    Dim entryValue As String = If(entry.Attribute("Value")?.Value, "")
                    If Not String.IsNullOrEmpty(entryName) Then
                        xProjectDetails.Add(New XElement("Detail",
                            New XAttribute("Category", If(detailsGroup.Attribute("Name")?.Value, "")),
                            New XAttribute("Name", entryName),
                            New XAttribute("Value", entryValue)))
                    End If
                Next
            Next
            ' The ProjectDetails element is appended even when it has no children, provided the
            ' project file loaded.
            xNoteRoot.Add(xProjectDetails)
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            LogService._logger.LogWarning(String.Format("Error Details: {0} | StackTrace: {1}", ex.Message, ex.StackTrace))
        End Try

    End Sub

End Module
