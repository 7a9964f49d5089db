' Rewrites option-rule text, repaths xrefs and stores extra data on entities for the drawings of
' the current project. BatchFindAndReplaceOptionRule checks that a project is open and shows the
' selection dialog. After OK, it calls the BatchFindAndReplaceOptionRuleTool steps in a fixed
' order: prepare values, process the selected files, process settings, handle locked files, and
' write the report. FindAndReplaceObjectOpts edits the Rule and ElseIfRule text of each object
' option in one database. The remaining methods write and read entity extension dictionaries: the
' source-entity handle, paired under "GARBEREN_SOURCEOBJECT", and the auto-dimension group and
' level.
Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.Aec.Project
Imports Autodesk.Aec.PropertyData
Imports Autodesk.Aec.PropertyData.DatabaseServices
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.Aec.DatabaseServices
Imports System.Xml
Imports System.Runtime.CompilerServices
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Common.Enums
Imports GarbeRen.Common.Interfaces
Imports GarbeRen.Common.Validators
Imports System.Windows
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.Views
Imports AcContext = GarbeRen.Acad.Common.Context
Imports GarbeRen.Logging

Partial Public Module DwgTools


  ''' <summary>
  ''' Appends one report line for each rule it changes. It sets turnOnAllOptionLabel to True when
  ''' anything changes but never back to False, so a caller can gather the flag across several
  ''' drawings.
  ''' </summary>
  Private Sub FindAndReplaceObjectOpts(db As Database, ByRef ReportMessages As List(Of String), findWhat As String, replaceWith As String, lspecfile As String, ByRef turnOnAllOptionLabel As Boolean)
    LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(FindAndReplaceObjectOpts)} START")

    Dim colObjs As List(Of ObjectOpt) = GetAllObjectOpts(Nothing, False, db)

    ReportMessages.Add("")
    ReportMessages.Add("Object Options:")
    For Each objOpt As ObjectOpt In colObjs
      Dim IsRuleChanged = False

      Dim oldValRule = objOpt.Rule
      Dim oldValElseIfRule = objOpt.ElseIfRule

      'Rule
      Dim newRule = " " & objOpt.Rule.ToLower & " "
      newRule = newRule.Replace(findWhat, replaceWith)
      ' The padding is trimmed before comparing, so only a real replacement counts as a change.
      ' The stored value is the text rebuilt by OptRule.GetRuleString, not the raw replaced
      ' string.
      If Trim(objOpt.Rule.ToLower) <> Trim(newRule.ToLower) Then
        IsRuleChanged = True
        Dim drObj = New OpenOptionRuleTool
        drObj.lspecFile = lspecfile
        objOpt.Rule = New OptRule(lspecfile, newRule).GetRuleString
        ReportMessages.Add($"{objOpt.Ent.Id.ToString} : Old = {oldValRule}    New = {objOpt.Rule}")
      End If

      'ElseIF Rule
      Dim newElseIfRule = " " & objOpt.ElseIfRule.ToLower & " "
      newElseIfRule = newElseIfRule.Replace(findWhat, replaceWith)
      If Trim(objOpt.ElseIfRule.ToLower) <> Trim(newElseIfRule.ToLower) Then
        IsRuleChanged = True
        Dim drObj = New OpenOptionRuleTool
        drObj.lspecFile = lspecfile
        objOpt.ElseIfRule = New OptRule(lspecfile, newElseIfRule).GetRuleString
        ReportMessages.Add($"{objOpt.Ent.Id.ToString} : Old = {oldValElseIfRule}    New = {objOpt.ElseIfRule}")
      End If

      ' save changes
      If IsRuleChanged = True Then
        turnOnAllOptionLabel = True
        Dim msg = ""
        If String.IsNullOrEmpty(objOpt.Rule) Then
          RemoveExtDict(objOpt.Ent, ObjectOptDictName, db, msg, True)
        Else
          SaveObjectOpt(objOpt.Ent, objOpt, db, msg, True)
        End If
        If Not String.IsNullOrEmpty(msg) Then ReportMessages.Add(msg)
      End If
    Next

    LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(FindAndReplaceObjectOpts)} END")

  End Sub

  ''' <summary>
  ''' Opens every drawing found under projectPath in a side database and rewrites the paths and
  ''' block names of its top-level xrefs using each find/replace pair. A drawing is saved only when
  ''' some pair matched. Files that fail to read are logged and skipped.
  ''' </summary>
  Public Sub RepathXrefs(frs As List(Of FindReplace), projectPath As String)
    LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(RepathXrefs)} START")
    Dim pathDi As New System.IO.DirectoryInfo(projectPath)
    Dim colFiles As List(Of FileInfo) = ProjectTools.GetAllDrawingFiles(pathDi)
    For Each fi As FileInfo In colFiles
      Dim modified = False
      Using db As New Database(False, True)
        Dim dwgFileName = fi.FullName

        Try
          db.ReadDwgFile(dwgFileName, FileOpenMode.OpenForReadAndAllShare, False, Nothing)
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
          LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
          Continue For
        End Try

        ' Node 0 of the graph is the host drawing, so the loop starts at 1. For example, three
        ' xrefs give NumNodes = 4, and nodes 1 to 3 are visited. Nested xrefs are skipped, so only
        ' references attached directly to this drawing are changed.
        Dim grph As XrefGraph = db.GetHostDwgXrefGraph(True)
        Using tr As Transaction = db.TransactionManager.StartTransaction
          Dim roots As Integer = grph.NumNodes - 1
          For I As Integer = 1 To roots
            Dim xrfnode As Autodesk.AutoCAD.DatabaseServices.XrefGraphNode = grph.GetXrefNode(I)
            If Not xrfnode.IsNested Then
              Dim btrXrfdef As BlockTableRecord = CType(tr.GetObject(xrfnode.BlockTableRecordId, OpenMode.ForRead), BlockTableRecord)
              Dim currentPathName = btrXrfdef.PathName
              ' The match test uses the path read before any pair ran, while each Replace acts on
              ' the already updated PathName. Pairs are therefore applied in list order.
              For Each fr As FindReplace In frs
                If currentPathName.IndexOf(fr.Find) >= 0 Then
                  ' Upgrades the record that is already open to write mode, so the PathName and
                  ' Name assignments below are allowed.
                  tr.GetObject(btrXrfdef.ObjectId, OpenMode.ForWrite)
                  btrXrfdef.PathName = btrXrfdef.PathName.Replace(fr.Find, fr.Replace)
                  btrXrfdef.Name = btrXrfdef.Name.Replace(fr.Find, fr.Replace)
                  modified = True
                End If
              Next
            End If
          Next
          ' Drawings with no match are neither committed nor rewritten. A failed save is only
          ' logged, and the loop moves on to the next file.
          If modified Then
            tr.Commit()
            Try
              db.SaveAs(dwgFileName, DwgVersion.AC1027)
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
              LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            End Try
          End If
        End Using
      End Using
    Next
    LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(RepathXrefs)} END")
  End Sub

  ''' <summary>
  ''' With selAllFiles, every project file is selected and the list is locked. Otherwise only the
  ''' active file is preselected. The rule file is garberen.xml in the project folder, and the
  ''' dialog is told whether a non-empty _findWhats list was given.
  ''' </summary>
  Public Sub BatchFindAndReplaceOptionRule(selAllFiles As Boolean, Optional _findWhat As String = "", Optional _replaceWith As String = "", Optional _findWhats As List(Of String) = Nothing)
    LogService._logger.LogDebug($"{NameOf(DwgTools)}.{NameOf(BatchFindAndReplaceOptionRule)}")
    Dim pMgr As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
    If Not pMgr.HasCurrentProject Then
      System.Windows.MessageBox.Show("Please open a project.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation)
      Return
    End If

    Dim proj As Project = pMgr.OpenProject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead, pMgr.CurrentProjectFileName.Path)
    Dim di As New System.IO.FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
    Dim lspecFile = di.DirectoryName & "\garberen.xml"
    Dim doesListExist = _findWhats IsNot Nothing AndAlso _findWhats.Count > 0
    Dim obj As BatchFindReplaceOptRule = New BatchFindReplaceOptRule(_findWhat, _replaceWith, doesListExist)
    obj.lspecFile = lspecFile

    'Projet Files
    obj.ProjectFiles = ProjectTools.GetProjectFiles(obj.lspecFile, di.FullName, True, True, Nothing)
    obj.ProjectFiles.SelAllFiles(selAllFiles)
    If selAllFiles = True Then
      obj.IsUneditable = True
    End If

    'ActiveFile
    If selAllFiles = False Then
      BatchFindAndReplaceOptionRuleTool.SelectActiveFile(obj, lspecFile, proj)
    End If

    ' The work runs only when the dialog returns True. The message filter and progress meter are
    ' passed into ProcessSelectedFiles so that Esc can cancel it.
    If Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(obj) = True Then
      'ObjectOptionRule
      BatchFindAndReplaceOptionRuleTool.PrepareFindReplaceValues(obj)
      Dim reportmessages As New List(Of String)
      Dim lockedFiles As New List(Of String)
      Dim msgfilter As MyMessageFilter

      ' Add the message filter to the application
      msgfilter = New MyMessageFilter()
      System.Windows.Forms.Application.AddMessageFilter(msgfilter)
      Dim pm As ProgressMeter = New ProgressMeter()
      ' The count of selected files serves as both the label and the progress limit. For example,
      ' five selected drawings give a limit of 5.
      pm.Start("Replacing " & obj.ProjectFiles.GetSelectedFiles().Count.ToString & " Drawings (Esc to cancel)")
      pm.SetLimit(obj.ProjectFiles.GetSelectedFiles().Count)

      'modeless show
      Dim win2 As SolveProjectProgress = New SolveProjectProgress()
      Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModelessWindow(win2)
      Try
      BatchFindAndReplaceOptionRuleTool.ProcessSelectedFiles(obj, proj, lspecFile, reportmessages, lockedFiles, msgfilter, pm, _findWhats)

      BatchFindAndReplaceOptionRuleTool.ProcessGarbeRenSettings(obj, di, lspecFile, reportmessages, _findWhats)

      BatchFindAndReplaceOptionRuleTool.HandleLockedFiles(lockedFiles, reportmessages)

      Finally
      pm.Stop()
      System.Windows.Forms.Application.RemoveMessageFilter(msgfilter)

      'turn off modeless
      win2.Close()
      End Try
      ' A new window with IsSolving set to False is shown modally to signal the end of the work,
      ' before the report file is written.
      win2 = New SolveProjectProgress()
      win2.IsSolving = False
      Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(win2)
      ' Write report file
      BatchFindAndReplaceOptionRuleTool.WriteReportFile(pMgr, proj, obj, reportmessages)
    End If
  End Sub


  '#Region "Object Options"
  Public Function SaveSourceEntityHandle(ent As Entity, handle As Handle) As Boolean
    ' Uses a transaction on the working database, so ent must belong to that database. Any
    ' existing entry is replaced. Returns True after the commit, or False when an AutoCAD
    ' exception rolls the transaction back.
    LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SaveSourceEntityHandle)} START")

    Try
      Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
        ' Creating an extension dictionary needs the entity open for write, so it is upgraded
        ' first.
        If ent.ExtensionDictionary.IsNull Then
          tr.GetObject(ent.ObjectId, OpenMode.ForWrite)
          ent.CreateExtensionDictionary
        End If
        Dim extDict As DBDictionary = CType(tr.GetObject(ent.ExtensionDictionary, OpenMode.ForWrite), DBDictionary)
        If extDict.Contains("GARBEREN_SOURCEOBJECT") Then
          extDict.Remove(extDict.GetAt("GARBEREN_SOURCEOBJECT"))
        End If
        Dim dbdict As New DBDictionary
        ' The entries of the new dictionary are marked as hard references.
        dbdict.TreatElementsAsHard = True
        extDict.SetAt("GARBEREN_SOURCEOBJECT", dbdict)
        tr.AddNewlyCreatedDBObject(dbdict, True)
        tr.GetObject(dbdict.ObjectId, OpenMode.ForWrite)

        Dim xrec As New Xrecord
        ' The handle value is stored as a single Int32 typed value under "Handle Value".
        ' GetSourceEntityHandle reads it back from the same place.
        Dim rb As New ResultBuffer(New TypedValue(DxfCode.Int32, handle.Value))
        xrec.Data = rb
        dbdict.SetAt("Handle Value", xrec)
        tr.AddNewlyCreatedDBObject(xrec, True)

        tr.Commit()
        Return True
      End Using
    Catch ex As Autodesk.AutoCAD.Runtime.Exception
      LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
      Return False
    End Try

  End Function

  Public Function GetSourceEntityHandle(ent As Entity) As Handle
    LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetSourceEntityHandle)} START")

    ' Handle is a structure, so Nothing gives the default handle. That default is returned when no
    ' entry exists or when an AutoCAD exception is caught.
    Dim rtn As Handle = Nothing
    Try
      Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
        If ent.ExtensionDictionary.IsNull = False Then
          Dim oExtDict As DBDictionary = CType(tr.GetObject(ent.ExtensionDictionary, OpenMode.ForRead), DBDictionary)
          If oExtDict.Contains("GARBEREN_SOURCEOBJECT") Then
            Dim oEntEntryId As ObjectId = oExtDict.GetAt("GARBEREN_SOURCEOBJECT")
            Dim dictSourceEnt As DBDictionary = CType(tr.GetObject(oEntEntryId, OpenMode.ForRead), DBDictionary)
            Dim xrecId As ObjectId = dictSourceEnt.GetAt("Handle Value")
            Dim xrec As Xrecord = CType(tr.GetObject(xrecId, OpenMode.ForRead), Xrecord)
            ' Reads the first typed value of the xrecord and widens it to Long to rebuild the
            ' handle.
            rtn = New Handle(CLng(xrec.Data.AsArray.ElementAt(0).Value))
          End If
        End If
      End Using
    Catch ex As Autodesk.AutoCAD.Runtime.Exception
      LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
    End Try

    LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetSourceEntityHandle)} END")
    Return rtn
  End Function

  ''' <summary>
  ''' Returns True only for a block reference whose Name equals DatumBlockName. Any other entity
  ''' type gives False.
  ''' </summary>
  Public Function IsOptionDatum(tr As Transaction, ent As Entity) As Boolean
    LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(IsOptionDatum)} START")

    Dim rtn As Boolean = False
    If TypeOf ent Is BlockReference Then
      Dim blkref As BlockReference = CType(tr.GetObject(ent.Id, OpenMode.ForRead), BlockReference)
      If blkref IsNot Nothing AndAlso blkref.Name = DatumBlockName Then
        rtn = True
      End If
    End If

    LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(IsOptionDatum)} END")
    Return rtn
  End Function
  '#End Region

  '#Region "Auto Dimension"
  Public Function GetLevels() As List(Of ProjectLevel)
    LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetLevels)} START")

    Dim pMgr As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
    Dim ret As New List(Of ProjectLevel)
    If pMgr.HasCurrentProject Then
      Dim proj As Project = pMgr.OpenProject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead, pMgr.CurrentProjectFileName.Path)
      Dim pConfig As ProjectConfiguration = proj.Configuration
      Dim levels As IEnumerator = pConfig.Levels.GetEnumerator()
      Do While levels.MoveNext()
        Dim pl As ProjectLevel = CType(levels.Current, ProjectLevel)
        ret.Add(pl)
      Loop
    End If

    LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetLevels)} END")
    Return ret.OrderBy(Function(level) level.Id).ToList
  End Function

  ''' <summary>
  ''' Replaces any existing auto-dimension entry on ent with an xrecord holding groupName and then
  ''' levelName as two text values. Readers must use that order. Failures are only logged, and
  ''' nothing tells the caller whether the save succeeded.
  ''' </summary>
  Public Sub SaveAutoDimBlock(ent As Entity, groupName As String, levelName As String)
    LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SaveAutoDimBlock)} START")

    Try
      Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
        If ent.ExtensionDictionary.IsNull Then
          tr.GetObject(ent.ObjectId, OpenMode.ForWrite)
          ent.CreateExtensionDictionary
        End If
        Dim oExtDict As DBDictionary = CType(tr.GetObject(ent.ExtensionDictionary, OpenMode.ForWrite), DBDictionary)

        If oExtDict.Contains(AutoDimBlockDictName) Then
          oExtDict.Remove(oExtDict.GetAt(AutoDimBlockDictName))
        End If
        Dim dbdict As New DBDictionary
        dbdict.TreatElementsAsHard = True
        oExtDict.SetAt(AutoDimBlockDictName, dbdict)
        tr.AddNewlyCreatedDBObject(dbdict, True)
        tr.GetObject(dbdict.ObjectId, OpenMode.ForWrite)

        Dim xrec As New Xrecord
        Dim rb As New ResultBuffer(New TypedValue(DxfCode.Text, groupName))
        rb.Add(New TypedValue(DxfCode.Text, levelName))
        xrec.Data = rb
        dbdict.SetAt(AutoDimBlockXrecName, xrec)
        tr.AddNewlyCreatedDBObject(xrec, True)

        tr.Commit()
      End Using
    Catch ex As Autodesk.AutoCAD.Runtime.Exception
      LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
    End Try

    LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SaveAutoDimBlock)} END")
  End Sub

  '#End Region

End Module
