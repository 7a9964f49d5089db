' Builds a solved copy of a project drawing. Option rules decide whether the drawing is solved and
' under which name, then the source is copied into a solved category folder. A side database read
' from the source rewrites that copy before the shared Solve routine processes it. Problems that
' stop the run are written to the command line and added to the SolveLogFile's error list, and the
' routine then returns. When the file options ask only for an override refresh and the solved file
' already exists, RefreshOverrideSetting reopens that drawing instead of rebuilding it.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports GarbeRen.Common.Models
Imports GarbeRen.Logging.LogService

Partial Public Module SolveTools
    ''' <summary>
    ''' The steps run in a fixed order: rule checks, target path, open-document check, copy, path
    ''' rewriting in a side database, then Solve on the copy. slf is filled along the way and is the
    ''' caller's only record of an early exit.
    ''' </summary>
    Public Sub SolveDrawing(ByVal lspecfile As String, ByVal OptSels As List(Of OptSel), ByVal pf As Autodesk.Aec.Project.ProjectFile, ByVal prj As Autodesk.Aec.Project.Project, ByVal Mirror As Boolean, ByRef slf As Models.SolveLogFile, Optional ByVal CloseDrawing As Boolean = True, Optional ByRef showProgression As Boolean = False, Optional titleBoxMessage As String = "")

        _logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(SolveDrawing)} START", Nothing)

        'Set SourceFile Path
        slf.SourceFilePath = pf.DrawingLogicalPath

        'Get Working Directory - XML File Location
        Dim wdi As New System.IO.FileInfo(Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
        Dim sf As New GarbeRen.Common.Models.FileModel(pf.FileName, pf.Category, pf.DrawingFullPath, pf.FileCategory, False)
        Dim solvedFileName As String = pf.FileName
        ' File options are looked up in the spec file for the source file model, with the project
        ' file's folder passed as the working directory.
        Dim FileSettings = GarbeRen.Common.GarbeRenXml.GetFileOpt(lspecfile, wdi.FullName, sf)

        'Check File Option Rules (Optional: Skip Solve Rule at Project Settings)
        Dim _solve = GarbeRen.Common.OptionRule.SolveRule(OptSels, FileSettings.Rule)
        ' A false rule ends the run before any category is created or any file is copied.
        If Not _solve Then

            'Log File Option Rule
            Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbCrLf & "File Option prevented '" & pf.FileName & "' from Solving (Rule = " & FileSettings.Rule & ")." & vbCrLf)
            Dim _err As New Models.ErrorMessageModel("File Option prevented '" & pf.FileName & "' from Solving (Rule = " & FileSettings.Rule & ").", "", "")
            slf.ErrorMessages.Add(_err)
            Return
        End If


        'Check Condition Rules
        For Each cond In FileSettings.Conditions
            ' Conditions are tried in their listed order and only the first match renames the
            ' output. With no match, the source file name is kept.
            Dim _r = GarbeRen.Common.OptionRule.SolveRule(OptSels, cond.Rule)
            If _r Then
                solvedFileName = cond.Name
                Exit For
            End If
        Next

        'Get Default Settings
        Dim pwios = GarbeRen.Common.GarbeRenXml.GetProjectSettings(lspecfile)

        'Get a Datatable for LayerInfo
        Dim layerTable = GetEmptyLayerDataTable()

        'Setup Solved Category
        Dim solvedCat = prj.GetCategoryString(pf.FileCategory) & "\" & GarbeRen.Common.GarbeRenDefaults.SolvedCategory
        ' Example: with category Constructs and a matching condition named Plan, the target
        ' becomes Plan plus SolvedExtension under Constructs, then SolvedCategory. The .dwg
        ' extension is added separately, both here and in slf.SolvedFilePath.
        Dim solvedFileNameWithExt = solvedFileName & GarbeRen.Common.GarbeRenDefaults.SolvedExtension
        Dim solvedFilePath = solvedCat & "\" & solvedFileNameWithExt

        'Set SolvedFilePath in SolveLogFile
        slf.SolvedFilePath = solvedFilePath & ".dwg"

        'Check if file name is to long, must be less than 260
        If solvedFilePath.Length > 259 Then

            Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbCrLf & "File name '" & solvedFilePath & "' is to long, must be less than 260 charecters." & vbCrLf)
            Dim _err As New Models.ErrorMessageModel("File name '" & solvedFilePath & "' is to long, must be less than 260 charecters.", "", "")
            slf.ErrorMessages.Add(_err)
            Return
        End If

        ' The source's subfolder is repeated below the solved category, e.g. Constructs, then
        ' SolvedCategory, then Level1.
        If Not String.IsNullOrEmpty(pf.RelativeCategory) Then
            solvedCat = solvedCat & "\" & pf.RelativeCategory
        End If
        ' The target category is created before its full path is read and before the file is
        ' copied into it.
        If Not prj.CategoryExists(solvedCat) Then
            prj.AddCategory(solvedCat)
        End If
        Dim solvedFullPath = prj.GetFullPath(solvedCat) & "\" & solvedFileNameWithExt & ".dwg"

        For Each doc As Autodesk.AutoCAD.ApplicationServices.Document In Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager

            ' Names are compared case-insensitively, so a solved drawing that is open in the
            ' editor under any casing stops the run here.
            If doc.Name.ToLower() = solvedFullPath.ToLower() Then

                Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(vbCrLf & solvedFullPath & " already open." & vbCrLf)
                Dim _messages As New Models.ErrorMessageModel(solvedFullPath & " already open.", "", "")
                slf.ErrorMessages.Add(_messages)
                Return

            End If

        Next

        'If FileOpt.RefreshOverrideSetting is true then refresh only the override setting
        If FileSettings.RefreshOverrideSetting AndAlso System.IO.File.Exists(solvedFullPath) Then
            ' Only the existing solved drawing is refreshed. No copy, path rewriting or Solve
            ' takes place.
            RefreshOverrideSetting(prj, solvedCat, solvedFileNameWithExt, CloseDrawing)
            Return
        End If

        'Copy File to the Working Directory
        prj.CopyFile(pf.Category & "\" & pf.FileName, solvedCat & "\" & solvedFileNameWithExt, solvedFileNameWithExt, True)
        ' _f is the solved copy. Its paths are the base for the rewritten references and the
        ' target of the final save.
        Dim _f = prj.GetFile(solvedCat & "\" & solvedFileNameWithExt)

        'Detach Option Set Xref's in Solved Drawing
        Using db As New Autodesk.AutoCAD.DatabaseServices.Database(False, True)

            ' _wasRemoved is set by any change in either transaction and decides whether the side
            ' database is saved over the copy. Otherwise the plain copy goes to Solve.
            Dim _wasRemoved = False
            ' The side database reads the source drawing, not the copy, so every edit below starts
            ' from the original content and is then saved under the copy's path.
            db.ReadDwgFile(pf.DrawingFullPath, FileOpenMode.OpenForReadAndAllShare, False, Nothing)

            Using trans As Transaction = db.TransactionManager.StartTransaction

                ' Node 0 of the xref graph is the host drawing itself, so the loop starts at 1; a
                ' graph of 3 nodes visits nodes 1 and 2. Nested xrefs are skipped, so only xrefs
                ' attached directly to this drawing are handled.
                Dim _xrg As XrefGraph = db.GetHostDwgXrefGraph(True)
                Dim _blkTable As BlockTable = trans.GetObject(db.BlockTableId, OpenMode.ForWrite)

                Dim _outXrefs As New List(Of ObjectId)

                For i = 1 To _xrg.NumNodes - 1

                    Dim _node = _xrg.GetXrefNode(i)

                    If Not _node.IsNested Then

                        Dim xrfNode As XrefGraphNode = _xrg.GetXrefNode(i)
                        Dim btr As BlockTableRecord = trans.GetObject(xrfNode.BlockTableRecordId, OpenMode.ForRead)

                        ' An xref counts as an option set when its saved path contains the
                        ' OptionSetsCategory folder followed by a backslash, at any position.
                        If Not (btr.PathName.IndexOf(GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory & "\") < 0) Then
                            _outXrefs.Add(btr.ObjectId)
                        End If

                    End If

                Next

                ' Ids are collected first and detached after the graph walk, so the graph is not
                ' changed while it is being read.
                If _outXrefs.Count > 0 Then

                    _wasRemoved = True

                    For Each _objId In _outXrefs
                        db.DetachXref(_objId)
                    Next

                End If

                trans.Commit()

            End Using

            ' A second transaction is used so that the xref graph below is built after the
            ' detaches have been committed.
            Using acTrans As Transaction = db.TransactionManager.StartTransaction

                'Save Layer Data
                SaveLayerData(acTrans, db, layerTable)

                Dim _xrg As XrefGraph = db.GetHostDwgXrefGraph(True)
                Dim _blkTable As BlockTable = acTrans.GetObject(db.BlockTableId, OpenMode.ForWrite)

                Dim _dbdictionary As DBDictionary

                For i = 1 To _xrg.NumNodes - 1

                    Dim node = _xrg.GetXrefNode(i)

                    If Not node.IsNested Then

                        Dim btr As BlockTableRecord = acTrans.GetObject(node.BlockTableRecordId, OpenMode.ForRead)

                        ' Xref paths are resolved against the source drawing's category folder,
                        ' because that is where their relative form applied.
                        Dim _fullpath = System.IO.Path.GetFullPath(System.IO.Path.Combine(pf.CategoryFullPath, btr.PathName))
                        Dim _fileCat = prj.GetCategory(_fullpath)

                        ' Xrefs whose resolved path falls in project categories 1 to 3 are
                        ' repointed to their solved counterpart. Any other result keeps its target
                        ' and may only have its relative path adjusted.
                        Select Case _fileCat

                            Case 1, 2, 3

                                Dim isOptSet As Boolean = False
                                Dim _relativePath As String
                                ' The first segment of the category-relative path shows whether
                                ' the xref already sits in the solved or option-set folder. For
                                ' example, Level1\Walls.dwg gives Level1, while a bare Walls.dwg
                                ' becomes an empty string after the Replace, so a file at the
                                ' category root never counts as an option set.
                                _relativePath = prj.GetCategoryRelativePath(_fullpath).Split("\"c)(0)
                                _relativePath = _relativePath.Replace(System.IO.Path.GetFileName(_fullpath), "")
                                If _relativePath.ToLower = GarbeRen.Common.GarbeRenDefaults.SolvedCategory.ToLower OrElse _relativePath.ToLower = GarbeRen.Common.GarbeRenDefaults.OptionSetsCategory.ToLower() Then
                                    isOptSet = True
                                End If

                                ' _relative keeps only the folder part: Level1\Walls.dwg gives
                                ' Level1, and Walls.dwg gives an empty string, which adds no
                                ' segment below.
                                Dim _relative = prj.GetCategoryRelativePath(_fullpath)
                                _relative = _relative.Replace(System.IO.Path.GetFileName(_fullpath), "")
                                _relative = _relative.TrimEnd("\"c)

                                Dim _newCat = prj.GetCategoryString(_fileCat)

                                ' Xrefs already under the solved or option-set folder keep their
                                ' category and name. All others point at the solved copy of the
                                ' referenced drawing, e.g. Walls becomes Walls plus
                                ' SolvedExtension under the category, SolvedCategory and Level1.
                                If Not isOptSet Then
                                    _newCat = _newCat & "\" & GarbeRen.Common.GarbeRenDefaults.SolvedCategory
                                End If

                                If Not String.IsNullOrEmpty(_relative) Then _
                                    _newCat = _newCat & "\" & _relative


                                Dim _newFileName = System.IO.Path.GetFileNameWithoutExtension(_fullpath)
                                If Not isOptSet Then
                                    _newFileName = _newFileName & GarbeRen.Common.GarbeRenDefaults.SolvedExtension
                                End If


                                ' This ProjectFile is used below only to compute the relative path
                                ' to the target drawing.
                                Dim _file As New Autodesk.Aec.Project.ProjectFile(prj)
                                _file.Category = _newCat
                                _file.FileName = _newFileName

                                acTrans.GetObject(btr.ObjectId, OpenMode.ForWrite)
                                If Not isOptSet Then

                                    Try

                                        ' The block name follows the new file name so that it
                                        ' matches the solved drawing the xref now points at.
                                        btr.Name = _newFileName

                                    Catch exAc As Autodesk.AutoCAD.Runtime.Exception
                                        _logger.LogWarning($"Error Details: {exAc.Message} | StackTrace: {exAc.StackTrace}", Nothing)

                                        ' A rename that fails is retried with a counter until
                                        ' accepted or the failure is not a name clash, e.g.
                                        ' "Plan (2)", then "Plan (3)".
                                        Dim _count = 2
                                        While True
                                            Try

                                                _logger.LogDebug($"{NameOf(SolveDrawing)}", New Dictionary(Of String, String) From {{"xBuildFileName", _newFileName & " (" & _count & ")"}})
                                                btr.Name = _newFileName & " (" & _count & ")"
                                                Exit While

                                            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                                _logger.LogError($"Error in {NameOf(SolveDrawing)}", ex)
                                                If ex.ErrorStatus <> Autodesk.AutoCAD.Runtime.ErrorStatus.DuplicateRecordName Then Exit While
                                                _count += 1
                                            End Try

                                        End While

                                    End Try

                                End If

                                ' The new path is relative to the solved copy's category folder,
                                ' which is where the rewritten drawing is saved.
                                btr.PathName = _file.GetRelativePath(_f.CategoryFullPath, False)

                                _wasRemoved = True

                            Case Else
                                ' The solved copy sits inside an extra SolvedCategory folder. A
                                ' path that climbs out of the source folder therefore needs one
                                ' more ..\ to reach the same file, while paths without a leading
                                ' ..\ are left unchanged.
                                If btr.PathName.StartsWith("..\") Then

                                    acTrans.GetObject(btr.ObjectId, OpenMode.ForWrite)
                                    btr.PathName = "..\" & btr.PathName
                                    _wasRemoved = True

                                End If

                        End Select
                    End If

                Next

                For Each objId As ObjectId In db.DataLinkManager.GetDataLink

                    Dim _dataLink As DataLink = CType(acTrans.GetObject(objId, OpenMode.ForRead), DataLink)

                    ' Only Excel links are rewritten. Their connection string holds the file path
                    ' before the first "!".
                    If _dataLink.DataAdapterId = "AcExcel" Then

                        Dim _connectionString = _dataLink.ConnectionString

                        Try

                            Dim _cs = _connectionString.Substring(0, _connectionString.IndexOf("!"))
                            Dim _t = _connectionString.Substring(_connectionString.IndexOf("!") + 1)

                            Dim _fullPath As String
                            _fullPath = System.IO.Path.GetFullPath(System.IO.Path.Combine(pf.CategoryFullPath, _cs))

                            ' If combining the paths left the value unchanged, the link already
                            ' held a full path and is kept as it is.
                            If _fullPath.ToLower = _cs.ToLower Then Continue For

                            ' The new relative path is built from the solved drawing's full path,
                            ' so the link resolves from the copy.
                            Dim _relativePath = GarbeRen.Common.Tools.GetRelativePath(_fullPath, solvedFullPath)

                            acTrans.GetObject(objId, OpenMode.ForWrite)

                            ' The part after "!" is kept as it was, e.g.
                            ' "..\..\Data\Rooms.xlsx!Rooms".
                            _dataLink.ConnectionString = _relativePath & "!" & _t

                            _wasRemoved = True

                        Catch exAc As Autodesk.AutoCAD.Runtime.Exception
                            _logger.LogWarning($"Error Details: {exAc.Message} | StackTrace: {exAc.StackTrace}", Nothing)

                        End Try

                    End If

                Next

                _dbdictionary = TryCast(acTrans.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead), DBDictionary)

                If _dbdictionary.Contains("ACAD_PDFDEFINITIONS") Then

                    Dim _listId = _dbdictionary.GetAt("ACAD_PDFDEFINITIONS")

                    Dim _pdfDic As DBDictionary = CType(acTrans.GetObject(_listId, OpenMode.ForRead), DBDictionary)

                    For Each _entry As DBDictionaryEntry In _pdfDic

                        Dim _pdfDefinition As PdfDefinition = CType(acTrans.GetObject(_entry.Value, OpenMode.ForRead), PdfDefinition)

                        ' Only source names that start with "." are treated as relative. For
                        ' example, ..\Pdf\Site.pdf is resolved against the source category folder
                        ' and then made relative to the solved drawing.
                        If _pdfDefinition.SourceFileName.Substring(0, 1) = "." Then

                            Dim _fullPath As String
                            _fullPath = System.IO.Path.GetFullPath(System.IO.Path.Combine(pf.CategoryFullPath, _pdfDefinition.SourceFileName))

                            If _fullPath.ToLower = _pdfDefinition.SourceFileName.ToLower Then Continue For

                            Dim _relativePath = GarbeRen.Common.Tools.GetRelativePath(_fullPath, solvedFullPath)

                            acTrans.GetObject(_entry.Value, OpenMode.ForWrite)

                            _pdfDefinition.SourceFileName = _relativePath

                            _wasRemoved = True

                        End If

                    Next

                End If

                acTrans.Commit()

            End Using

            ' With nothing changed, the file produced by CopyFile is left as it is and no save
            ' happens.
            If _wasRemoved Then
                Try

                    ' A failed save is only logged, and Solve still runs on the copy at
                    ' _f.DrawingFullPath.
                    db.SaveAs(_f.DrawingFullPath, True, DwgVersion.AC1027, db.SecurityParameters)

                Catch exAc As Autodesk.AutoCAD.Runtime.Exception
                    _logger.LogWarning($"Error Details: {exAc.Message} | StackTrace: {exAc.StackTrace}", Nothing)

                End Try
            End If

        End Using

        ' Solve works on the copy's path and receives the layer data captured from the source
        ' drawing.
        Solve(OptSels, _f.DrawingFullPath, Mirror, slf, CloseDrawing, layerTable, Nothing, showProgression, titleBoxMessage)

        _logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(SolveDrawing)} END", Nothing)

    End Sub

    ''' <summary>
    ''' Opens the existing solved drawing in the editor, runs the section result refresh for all
    ''' objects, regenerates and saves the drawing in place. When CloseDrawing is set, it then
    ''' closes the drawing without saving again.
    ''' </summary>
    Private Sub RefreshOverrideSetting(ByVal prj As Autodesk.Aec.Project.Project, ByVal SolvedCat As String, ByVal SolvedFileName As String, Optional ByVal CloseDrawing As Boolean = True)

        _logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(RefreshOverrideSetting)} START", Nothing)

        'Get Project File Object for Solved Drawing
        Dim _f = prj.GetFile(SolvedCat & "\" & SolvedFileName)

        'Open Solved File
        Dim doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.Open(_f.DrawingFullPath, False)
        ' The document must be active because the lock, command, regen, save and close below all
        ' act on the active document.
        Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument = doc

        'Refresh Override
        Using Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.LockDocument
            ' The document lock is held while the command runs and the view regenerates. The
            ' trailing spaces in the command string act as Enter presses that complete its
            ' prompts.
            Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication.ActiveDocument.SendCommand("_Aec2dSectionResultRefresh all  ")
            Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor.Regen()
        End Using

        Try

            ' Saving under the document's own name writes the refreshed result back to the solved
            ' file.
            Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.SaveAs(Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Name, True, DwgVersion.AC1027, Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.SecurityParameters)

        Catch exAc As Autodesk.AutoCAD.Runtime.Exception
            _logger.LogWarning($"Error Details: {exAc.Message} | StackTrace: {exAc.StackTrace}", Nothing)

        End Try

        If CloseDrawing Then
            Try

                ' Discarding happens after the save, so only changes made after that save are
                ' lost.
                Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.CloseAndDiscard()

            Catch exAc As Autodesk.AutoCAD.Runtime.Exception
                _logger.LogWarning($"Error Details: {exAc.Message} | StackTrace: {exAc.StackTrace}", Nothing)

            End Try

        End If

        _logger.LogInformation($"{NameOf(SolveTools)}.{NameOf(RefreshOverrideSetting)} END", Nothing)

    End Sub

End Module
