' Opens one drawing of the current project, clears what earlier runs left in it, applies the
' chosen options, mirrors it when asked, refreshes sections and schedules, then saves it and can
' close it. Every step works on the active document and the working database, so the opened
' drawing must be made active first. Routines from garberen.xml run at three points: before the
' option solves, after them but before mirroring, and after mirroring. Each phase is timed with
' stopwatches and reported through LogExecutionTime, which also updates ExecutionMetrics.
Imports Autodesk.Aec.Project
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports GarbeRen.Common
Imports GarbeRen.Logging.LogService
Imports AEP = Autodesk.Aec.Project

Partial Public Module SolveTools

    ''' <summary>
    ''' FilePath is used twice: to find the project file, whose category and view type control xref
    ''' handling and mirroring, and as the drawing to open. A current project must be open, because
    ''' its path locates both the project and the xml file. Passing ldt restores layer data before
    ''' solving. slf is only read here, for its source path. With CloseDrawing False, the saved
    ''' drawing stays open and active.
    ''' </summary>
    Public Sub Solve(ByVal OptSels As List(Of GarbeRen.Common.Models.OptSel),
                        ByVal FilePath As String, ByVal Mirror As Boolean,
                        ByRef slf As Models.SolveLogFile,
                        Optional CloseDrawing As Boolean = True,
                        Optional ByVal ldt As DataTable = Nothing, Optional ByVal ost As GarbeRen.Common.Models.OptSet = Nothing, Optional ByRef showProgression As Boolean = False, Optional titleBoxMessage As String = "")

        _logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(Solve)} START", Nothing)
        ' MasterWatch runs from entry to the PreSolve log, so that figure includes project lookup,
        ' opening the drawing and all preparation. xStopwatch times the open alone.
        Dim MasterWatch = Stopwatch.StartNew()
        Dim sw As Stopwatch
        Dim sw1 As Stopwatch

        ' Open the project and get the project file
        Dim proMgr As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        ' The project is opened read-only and is used only to fetch the ProjectFile for FilePath.
        Dim pro As AEP.Project = proMgr.OpenProject(OpenMode.ForRead, proMgr.CurrentProjectFileName.Path)
        Dim proFil As ProjectFile = pro.GetFile(FilePath)

        Dim proPath As New IO.FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
        ' Solve routines come from garberen.xml in the folder that holds the project file, so all
        ' drawings of one project share the same routines.
        Dim XmlPath As String = proPath.DirectoryName & "\garberen.xml"
        'Gets all items needed to be solved.
        Dim allSolveRoutines As New List(Of GarbeRen.Common.Models.AcadSolveRoutine)
        allSolveRoutines = GarbeRenXml.GetSolveRoutines(XmlPath)

        ' Open the document
        Dim doc As Document

        Dim xStopwatch = Stopwatch.StartNew()
        Try
            ' The second argument opens the drawing writable. Making it the active document
            ' matters because every later step works on MdiActiveDocument, ActiveDocument or the
            ' working database rather than on doc.
            doc = Application.DocumentManager.Open(FilePath, False)
            Application.DocumentManager.MdiActiveDocument = doc
        Catch ex As Exception
            ' A decryption failure becomes an OpenDrawingException carrying the path. Any other
            ' exception is rethrown unchanged, with its original stack.
            If ex.Message.Contains("Error Decrypting Data") Then
                Dim message As String = $"Error decrypting data: {FilePath}. "
                Throw New HandleException.OpenDrawingException(message)
            Else
                Throw
            End If
        End Try
        LogExecutionTime("PreSolve_OpenDrawing", xStopwatch)

        ' The lock covers all edits and the save. It is released before the drawing is closed,
        ' which happens outside this block.
        Using dl As DocumentLock = Application.DocumentManager.MdiActiveDocument.LockDocument()

            ' Update data links of the working database
            HostApplicationServices.WorkingDatabase.DataLinkManager.Update(
                Autodesk.AutoCAD.DatabaseServices.UpdateDirection.SourceToData,
                Autodesk.AutoCAD.DatabaseServices.UpdateOption.None)

            ' Create new layer and turn it off
            Dim oldLayerId As ObjectId = DwgTools.CreateLayer(Guid.NewGuid.ToString, 0, "", False, Nothing)
            ' The new layer gets a random GUID name and is switched off. Its id is later passed to
            ' FreezeXrefs when the drawing is a section.
            DwgTools.TurnLayerOff(oldLayerId, True)

            ' restore layer data from xml, only if a compare/update is beign done
            If Not ldt Is Nothing Then RestoreLayerData(XmlPath, ldt, ost)

            ' Unlock all layers
            DwgTools.LockLayers(Nothing, False, Nothing)

            ' unisolate objects
            DwgTools.UnIsolateObjects()

            ' Delete existing option labels and dims
            DwgTools.DeleteAllOptionLabels(Nothing, True, Nothing)

            'Delete all previous imported roof lines
            Dim rls As List(Of Autodesk.AutoCAD.DatabaseServices.Entity) = DwgTools.GetRoofLines()
            ' Roof lines and object extent entities left by earlier runs are removed here. An
            ' empty list skips the delete call.
            If rls.Count > 0 Then DwgTools.DeleteRoofLines(rls)

            'Delete all previous object extent entities
            Dim delents As List(Of Autodesk.AutoCAD.DatabaseServices.Entity) = DwgTools.GetEntities(GarbeRenDefaults.ObjectExtentDictName)
            If delents.Count > 0 Then DwgTools.DeleteEntities(delents)

            ' set layout and view
            LayoutManager.Current.CurrentLayout = "Model"
            DwgTools.SetView(DwgTools.ViewDirection.Top)
            DwgTools.SetVisualStyle("2dWireframe")

            ' Section drawings load their xrefs and freeze them against the new layer, and this is
            ' reversed after mirroring. Other drawings simply have every layer shown.
            If proFil.FileCategory = FileCategory.Section Then
                ' Load all Xrefs and freeze all but viewport view to be solved.
                DwgTools.LoadXrefs(True)
                DwgTools.FreezeXrefs(oldLayerId)
            Else
                ' Unfreeze all layers to organize layers.
                DwgTools.ShowAllLayers()
            End If

            ' Zoom to extents to verify entities are visible
            Application.AcadApplication.ZoomExtents()

            ''Code to provide support for solve routines from xml
            If allSolveRoutines.Count > 0 Then
                ' Only enabled PreSolve routines run, in list order. An empty Rule runs the
                ' routine unconditionally; otherwise OptionRule.SolveRule must be true for the
                ' selections. Only the AutoCadCommand action does anything here, and routines with
                ' other actions are passed over.
                Dim acadSr = allSolveRoutines.Where(Function(sr) sr.Trigger = GarbeRen.Common.Models.AcadSolveRoutine.SolveRoutineTrigger.PreSolve AndAlso sr.IsEnabled).ToList
                For Each sr In acadSr
                    If String.IsNullOrEmpty(sr.Rule) OrElse OptionRule.SolveRule(OptSels, sr.Rule) Then
                        If sr.Action = GarbeRen.Common.Models.AcadSolveRoutine.SolveRoutineAction.AutoCadCommand Then
                            Application.AcadApplication.ActiveDocument.SendCommand(sr.ActionString)
                        End If
                    End If
                Next
            End If


            ' MasterWatch is stopped here and not reused.
            LogExecutionTime("PreSolve", MasterWatch)

            sw = Stopwatch.StartNew()

            ' Solve Layer Options
            SolveLayerOpts(OptSels, showProgression)
            ' The solves run in a fixed order over the same drawing. Layer options go first, and
            ' SolveObjectOpts skips any option entity already erased. False polys come before the
            ' stretch, true poly and location solves, and property and block table solves come
            ' last. Reordering changes which entities later solves see.
            SolveObjectOpts(OptSels, showProgression:=showProgression)
            SolveFalsePolyOpts(OptSels, Nothing, showProgression)
            SolveStretchOpts(OptSels, showProgression, titleBoxMessage)
            ' True Polys and General opts reference false poly blocks
            SolveTruePolyOpts(OptSels, Nothing, showProgression, titleBoxMessage)
            SolveLocationOpts(OptSels, Nothing, showProgression, titleBoxMessage)
            SolveTextOpts(OptSels, Nothing, showProgression)
            ' Property options affect object properties
            SolvePropertyOpts(OptSels, slf, Nothing, showProgression, titleBoxMessage)
            '' Node and Det options effect blocktable Definitions
            SolveBlockTableRecords(OptSels, slf, showProgression, titleBoxMessage)

            'Delete all option datums
            DwgTools.DeleteOptionDatums()

#Region "Auto Dims - Work in Progress"

            ' Auto dimensions depend on settings stored with the active document. Nothing is
            ' generated unless UseAutoDims is set.
            Dim dimSettings As Models.AutoDimSettings = DwgTools.GetAutoDimSettings(Application.DocumentManager.MdiActiveDocument, False)
            If dimSettings.UseAutoDims Then
                Dim autoDims As New AutoDim(dimSettings)
                autoDims.GenerateAutoDims(True)
            End If

#End Region

            LogExecutionTime("MainSolve", sw)

            ' sw is restarted so it times everything from here through the save and close,
            ' reported as PostSolve.
            sw = Stopwatch.StartNew()

            ''Run post solve routines that execute before mirroring
            If allSolveRoutines.Count > 0 Then
                ' ExecutePostMirror splits the PostSolve routines. Those with it False run here,
                ' before mirroring, and those with it True run after mirroring. The rule and
                ' action checks match the pre-solve loop.
                Dim acadSr = allSolveRoutines.Where(Function(sr) sr.Trigger = GarbeRen.Common.Models.AcadSolveRoutine.SolveRoutineTrigger.PostSolve AndAlso Not sr.ExecutePostMirror AndAlso sr.IsEnabled).ToList
                For Each sr In acadSr
                    If String.IsNullOrEmpty(sr.Rule) OrElse OptionRule.SolveRule(OptSels, sr.Rule) Then
                        If sr.Action = GarbeRen.Common.Models.AcadSolveRoutine.SolveRoutineAction.AutoCadCommand Then
                            Application.AcadApplication.ActiveDocument.SendCommand(sr.ActionString)
                        End If
                    End If
                Next
            End If

            'mirror by view
            Dim wDetails As Boolean = False
            Dim isSection As Boolean = False

            ' Worked cases: Mirror False leaves both flags False. Mirror True on a longitudinal
            ' section sets wDetails, so MirrorAll includes details. Mirror True on a cross section
            ' sets isSection, which sends it down the no-mirror path. Any other file mirrors
            ' without details.
            If Mirror = True Then
                If proFil.FileCategory = FileCategory.Section Then
                    ' A section-category project file is expected to be a ProjectView; DirectCast
                    ' throws InvalidCastException otherwise.
                    Dim projView As ProjectView = DirectCast(proFil, ProjectView)
                    If projView.ViewType = ViewType.Longitudinal Then
                        wDetails = True
                    ElseIf projView.ViewType = ViewType.Cross Then
                        isSection = True
                    End If
                End If
            End If

            ' Drawings that are not mirrored, including cross sections, instead lose the polylines
            ' returned by GetDontMirrorPolylines. All of them are erased in one transaction that
            ' commits once.
            If Mirror AndAlso Not isSection Then
                'mirror all
                DwgTools.MirrorAll(XmlPath, wDetails)
            Else
                ' Erase Dont Mirror Polylines layer entities
                Dim roof_lines = DwgTools.GetDontMirrorPolylines(Nothing)
                If roof_lines.Count > 0 Then
                    Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction
                        For Each pl In roof_lines
                            tr.GetObject(pl.ObjectId, OpenMode.ForWrite)
                            pl.Erase()
                        Next
                        tr.Commit()
                    End Using
                End If
            End If


            'Sends the comamnd to run any post solve routines
            If allSolveRoutines.Count > 0 Then
                Dim acadSr = allSolveRoutines.Where(Function(sr) sr.Trigger = GarbeRen.Common.Models.AcadSolveRoutine.SolveRoutineTrigger.PostSolve AndAlso sr.ExecutePostMirror AndAlso sr.IsEnabled).ToList
                For Each sr In acadSr
                    If String.IsNullOrEmpty(sr.Rule) OrElse OptionRule.SolveRule(OptSels, sr.Rule) Then
                        If sr.Action = GarbeRen.Common.Models.AcadSolveRoutine.SolveRoutineAction.AutoCadCommand Then
                            Application.AcadApplication.ActiveDocument.SendCommand(sr.ActionString)
                        End If
                    End If
                Next
            End If

            ' Unfreeze all layers in Xrefs
            If proFil.FileCategory = FileCategory.Section Then
                Dim projView As ProjectView = DirectCast(proFil, ProjectView)
                ' Undoes the section preparation made before solving: xrefs are loaded with False
                ' and RestoreOldLayers runs.
                DwgTools.LoadXrefs(False)
                DwgTools.RestoreOldLayers()
            End If

            'Update all Sections
            Application.AcadApplication.ActiveDocument.SendCommand("_Aec2dSectionResultRefresh all  ")

            ' Reset Section views and view points
            If Mirror AndAlso Not isSection Then DwgTools.ResetSectionVectors()

            'Update all schedules
            Application.AcadApplication.ActiveDocument.SendCommand("scheduleupdatenow all  ")

            ' zoom extents to verify entities are visible
            Application.AcadApplication.ZoomExtents()

            ' Add regen
            Application.DocumentManager.MdiActiveDocument.Editor.Regen()

            ' Store source filename
            DwgTools.SetSourceFileName(slf.SourceFilePath, HostApplicationServices.WorkingDatabase)

            sw1 = Stopwatch.StartNew()
            Try
                ' The drawing is saved over its own name in AC1027 format, with a preview and its
                ' existing security parameters. An AutoCAD runtime failure is only logged, so
                ' Solve continues and may close the drawing unsaved. Other exception types still
                ' propagate.
                Application.DocumentManager.MdiActiveDocument.Database.SaveAs(Application.DocumentManager.MdiActiveDocument.Name, True, DwgVersion.AC1027, Application.DocumentManager.MdiActiveDocument.Database.SecurityParameters)
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                _logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
            End Try

            ' close file
        End Using
        ' CloseAndDiscard drops any change made after the save and acts on the active document,
        ' which is the solved drawing.
        If CloseDrawing Then
            Try
                Application.DocumentManager.MdiActiveDocument.CloseAndDiscard()
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                _logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}", Nothing)
            End Try

        End If

        ' sw1 covers the save and the close. sw covers all post-solve work, from the post-solve
        ' routines to the close.
        LogExecutionTime("PostSolve_SaveDrawing", sw1)
        LogExecutionTime("PostSolve", sw)
        _logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(Solve)} END", Nothing)
    End Sub

    ''' <summary>
    ''' Logs the execution time for a section of code.
    ''' </summary>
    ''' <param name="sectionName">The unique identifier for the section of code being timed.</param>
    ''' <param name="stopwatch">The Stopwatch object used to measure the execution time.</param>
    ''' <remarks>
    ''' This method stops the stopwatch, records the elapsed milliseconds for the section and logs them.
    ''' </remarks>
    Private Sub LogExecutionTime(sectionName As String, stopwatch As Stopwatch)
        stopwatch.Stop()
        Dim executionTime As Long = stopwatch.ElapsedMilliseconds
        ' Record metrics for the section
        Dim metrics = ExecutionMetrics(sectionName)
        ' The metrics are fetched by section name, so the second log line reports what is held for
        ' that name once this run is added.
        metrics.RecordExecution(executionTime)

        _logger.LogInformation($"{sectionName} - Time: {executionTime} ms", Nothing)
        _logger.LogInformation($"Total Execution {sectionName} - {metrics}", Nothing)
    End Sub

    ''' <summary>
    ''' Erases one entity in its own transaction and does nothing if the entity is already erased.
    ''' The transaction comes from the working database, so the entity must belong to it.
    ''' </summary>
    Public Sub EraseEntity(ByVal ent As Autodesk.AutoCAD.DatabaseServices.Entity)
        _logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(EraseEntity)} START", Nothing)
        ' Check if the entity is valid and not erased
        If Not ent.IsErased Then
            ' Start a transaction to modify the entity
            Using trans As Autodesk.AutoCAD.DatabaseServices.Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                ' Open the entity for modification
                trans.GetObject(ent.ObjectId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)

                ' Erase the entity
                ent.Erase()

                ' Commit the transaction
                trans.Commit()
            End Using
        End If
        _logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(EraseEntity)} END", Nothing)
    End Sub

    ''' <summary>
    ''' Acts on every layer option whose Rule is false for the selections; options whose rule holds
    ''' leave their layer alone. For a failing option, an empty or false ElseIfRule erases every
    ''' model-space entity on the layer, and a true ElseIfRule moves those entities to ElseIfLayer.
    ''' Example: Rule false, ElseIfRule true and ElseIfLayer present means the entities are moved to
    ''' the new layer, not erased. Entities in block definitions or layouts are not scanned. Each
    ''' option uses its own committed transaction.
    ''' </summary>
    Private Sub SolveLayerOpts(ByVal OptSels As List(Of GarbeRen.Common.Models.OptSel), Optional ByRef showProgression As Boolean = False)
        _logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(SolveLayerOpts)} START", Nothing)
        Dim layerOpts As List(Of Models.LayerOpt) = DwgTools.GetAllLayerOpts()
        For Each layerOpt As Models.LayerOpt In layerOpts
            If Not OptionRule.SolveRule(OptSels, layerOpt.Rule) Then
                ' Called once for each option that will change the drawing, before its transaction
                ' opens. The flag is passed ByRef, so the helper can change it for later calls.
                GetKeywordFromUser(showProgression, "1.Solve Layer Options")
                Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                    Dim ltr As LayerTableRecord = DirectCast(tr.GetObject(layerOpt.LayerTableRecord.ObjectId, OpenMode.ForWrite), LayerTableRecord)
                    ' SolveRule is evaluated even when ElseIfRule is empty, but an empty
                    ' ElseIfRule always leads to erasing.
                    If Not OptionRule.SolveRule(OptSels, layerOpt.ElseIfRule) OrElse String.IsNullOrEmpty(layerOpt.ElseIfRule) Then
                        ' Erase all model space entities on the layer
                        Dim ms As BlockTableRecord = DirectCast(tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForRead), BlockTableRecord)
                        For Each entId As ObjectId In ms
                            Dim ent As Autodesk.AutoCAD.DatabaseServices.Entity = DirectCast(tr.GetObject(entId, OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.Entity)
                            ' Entities already erased, for example by an earlier option in this
                            ' loop, are skipped.
                            If ent.IsErased Then Continue For
                            If ent.LayerId = ltr.Id Then
                                ' Entities are opened for read and upgraded only when they are on
                                ' the target layer, so write opens are limited to the entities
                                ' that change.
                                ent.UpgradeOpen()
                                ent.Erase()
                            End If
                        Next
                    Else
                        ' Move all model space entities on the layer to the else if layer
                        Dim newLayerId As ObjectId = DwgTools.GetLayerId(HostApplicationServices.WorkingDatabase, layerOpt.ElseIfLayer.Name)
                        ' If the else-if layer does not exist, the entities stay on their current
                        ' layer and the unchanged transaction still commits.
                        If newLayerId.IsValid Then
                            Dim ms As BlockTableRecord = DirectCast(tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForRead), BlockTableRecord)
                            For Each entId As ObjectId In ms
                                Dim ent As Autodesk.AutoCAD.DatabaseServices.Entity = DirectCast(tr.GetObject(entId, OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.Entity)
                                If ent.IsErased Then Continue For
                                If ent.LayerId = ltr.Id Then
                                    ent.UpgradeOpen()
                                    ent.SetLayerId(newLayerId, True)
                                End If
                            Next
                        End If
                    End If
                    tr.Commit()
                End Using
            End If
        Next
        _logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(SolveLayerOpts)} END", Nothing)
    End Sub

    ''' <summary>
    ''' Handles option-tagged entities one at a time. An entity whose Rule is false is erased,
    ''' unless its ElseIfRule is non-empty and true. In that case it moves to ElseIfLayer when that
    ''' layer exists, and is released from its anchor when ReleaseAnchor is set. btr is passed
    ''' unchanged to GetAllObjectOpts, and Solve passes nothing for it.
    ''' </summary>
    Private Sub SolveObjectOpts(ByVal OptSels As List(Of GarbeRen.Common.Models.OptSel), Optional ByVal btr As BlockTableRecord = Nothing, Optional ByRef showProgression As Boolean = False)
        _logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(SolveObjectOpts)} START", Nothing)
        Dim objectOpts As List(Of Models.ObjectOpt) = DwgTools.GetAllObjectOpts(btr, False, Nothing)
        Dim selectedOpts As List(Of Models.ObjectOpt) = objectOpts.Select(Function(oo) oo).ToList()
        For Each objOpt As Models.ObjectOpt In selectedOpts
            ' Entities erased earlier in the run, by the layer solve or by an earlier option, are
            ' skipped before any rule is evaluated.
            If objOpt.Ent.IsErased Then Continue For
            If Not OptionRule.SolveRule(OptSels, objOpt.Rule) Then
                GetKeywordFromUser(showProgression, "2.Solve Object Options")
                Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                    Dim ent As Autodesk.AutoCAD.DatabaseServices.Entity = DirectCast(tr.GetObject(objOpt.Ent.ObjectId, OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.Entity)
                    If Not OptionRule.SolveRule(OptSels, objOpt.ElseIfRule) OrElse String.IsNullOrEmpty(objOpt.ElseIfRule) Then
                        ent.Erase()
                    Else
                        Dim newLayerId As ObjectId = DwgTools.GetLayerId(HostApplicationServices.WorkingDatabase, objOpt.ElseIfLayer.Name)
                        If newLayerId.IsValid Then ent.SetLayerId(newLayerId, True)
                        ' ReleaseAnchor runs even when the else-if layer was not found.
                        If objOpt.ReleaseAnchor Then DwgTools.ReleaseAnchor(ent)
                    End If
                    tr.Commit()
                End Using
            End If
        Next
        _logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(SolveObjectOpts)} END", Nothing)
    End Sub
End Module
