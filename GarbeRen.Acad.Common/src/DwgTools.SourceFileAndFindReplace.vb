Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common.ComponentModelFramework
Imports GarbeRen.Common.Models
Imports GarbeRen.Logging
Imports Microsoft.Extensions.Logging

Partial Public Module DwgTools

    ''' <summary>
    ''' Replaces any earlier GARBEREN_SOURCEDRAWING entry with a new dictionary that holds a single
    ''' Xrecord named "Drawing". GetSourceFileName reads that Xrecord by position. fileName must not
    ''' be Nothing, because ToLower is called on it.
    ''' </summary>
    Public Sub SetSourceFileName(ByVal fileName As String, db As Database)

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SetSourceFileName)} START")
        Try
            ' Nothing is written unless Commit is reached. If an error occurs first, disposing the
            ' uncommitted transaction aborts it, so the old entry is never removed without a new
            ' one in its place.
            Dim tr As Transaction = db.TransactionManager.StartTransaction

            Using tr

                'Open the Named Object Dictionary for write
                Dim nod As DBDictionary = TryCast(tr.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForWrite), DBDictionary)

                'Check for our specific dictionary
                If nod.Contains("GARBEREN_SOURCEDRAWING") Then
                    'If it exists already, erase it and all its cust objs
                    nod.Remove(nod.GetAt("GARBEREN_SOURCEDRAWING"))
                End If

                Dim xrDict As New DBDictionary
                xrDict.TreatElementsAsHard = True 'Owned objects!!!
                nod.SetAt("GARBEREN_SOURCEDRAWING", xrDict)

                'Add the new object to the trans, and commit the trans
                tr.AddNewlyCreatedDBObject(xrDict, True)

                'Get the object for write
                tr.GetObject(xrDict.ObjectId, OpenMode.ForWrite)

                Dim xr As New Xrecord
                Dim newRb As New ResultBuffer
                ' Group code 1 stores both values as strings. Index 0 is a fixed label and index 1
                ' is the file name; GetSourceFileName depends on this order.
                newRb.Add(New TypedValue(1, "Drawing"))
                ' The name is stored lower-cased, so readers always get the lower-case form.
                newRb.Add(New TypedValue(1, fileName.ToLower))
                xr.Data = newRb
                xrDict.SetAt("Drawing", xr)
                tr.AddNewlyCreatedDBObject(xr, True)
                tr.Commit()
            End Using

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            LogService._logger.LogWarning($"{"Error Details:"} {ex.Message} | StackTrace: {ex.StackTrace}")
        End Try
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SetSourceFileName)} END")

    End Sub

    ''' <summary>
    ''' Returns "" when db is Nothing or the drawing has no GARBEREN_SOURCEDRAWING entry. It also
    ''' returns "" after an AutoCAD runtime error, once the message box has been shown.
    ''' </summary>
    Public Function GetSourceFileName(ByVal db As Database) As String

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetSourceFileName)} START")

        GetSourceFileName = ""

        If db Is Nothing Then Return GetSourceFileName


        Try

            Dim tr As Transaction = db.TransactionManager.StartTransaction()

            ' This transaction is only read from and is never committed. Disposing it aborts with
            ' no change to the drawing.
            Using tr

                'Open the Named Object Dictionary for read
                Dim nod As DBDictionary = TryCast(tr.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead), DBDictionary)

                'Check for our specific dictionary
                If nod.Contains("GARBEREN_SOURCEDRAWING") Then

                    'It exists, get it using a temp variable in case its not an xrecord!
                    Dim xrDictId As ObjectId = nod.GetAt("GARBEREN_SOURCEDRAWING")
                    Dim xrDict As DBDictionary = DirectCast(tr.GetObject(xrDictId, OpenMode.ForRead), DBDictionary)
                    Dim xrDrawingId As ObjectId = xrDict.GetAt("Drawing")
                    Dim xrDrawing As Xrecord = DirectCast(tr.GetObject(xrDrawingId, OpenMode.ForRead), Xrecord)
                    ' Index 1 is the file name; index 0 is the "Drawing" label written by
                    ' SetSourceFileName.
                    GetSourceFileName = CStr(xrDrawing.Data.AsArray(1).Value)

                End If

            End Using

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            System.Windows.MessageBox.Show(ex.Message, "GarbeRen", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
            LogService._logger.LogError($"Error in {NameOf(GetSourceFileName)}", ex)
        End Try

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetSourceFileName)} END")
    End Function

    ''' <summary>
    ''' Returns the previous working database so the caller can restore it. A Nothing argument
    ''' leaves the working database unchanged and returns Nothing, so that result must not be passed
    ''' back in to restore.
    ''' </summary>
    Public Function SetWorkingDatabase(ByVal db As Database) As Database

        'SetWorkingDatabase START

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SetWorkingDatabase)} START")

        SetWorkingDatabase = Nothing

        If db Is Nothing Then

            SetWorkingDatabase = Nothing

        Else

            'Set Return DB as OLD working DB.
            SetWorkingDatabase = HostApplicationServices.WorkingDatabase
            'Set working DB to NEW incoming DB
            HostApplicationServices.WorkingDatabase = db

        End If

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SetWorkingDatabase)} END")

    End Function

    ''' <summary>
    ''' Probes by opening the existing file for exclusive read/write. Any other open handle, or the
    ''' read-only attribute, makes the open fail. Only IOException and UnauthorizedAccessException
    ''' count as locked. FileNotFoundException derives from IOException, so a missing file also
    ''' returns True. Any other exception falls through to False.
    ''' </summary>
    Public Function IsFileLockedOrReadonly(ByVal fi As FileInfo) As Boolean

        'IsFileLocked START

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(IsFileLockedOrReadonly)} START")
        'Do NOT change start line, used in replace logic.

        Dim stream As FileStream = Nothing

        Try

            stream = fi.Open(FileMode.Open, FileAccess.ReadWrite, FileShare.None)

        Catch ex As Exception

            ' the file is inaccessible because is protected by the Operating System, or because the file is marked read-only, the file is locked by another application

            LogService._logger.LogWarning($"{"Error Details:"} {ex.Message} | StackTrace: {ex.StackTrace}")

            ' Returning True here skips the END log line, which is written only on the False path.
            If TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException Then
                Return True
            End If

        Finally

            ' Closing the probe stream releases the exclusive handle, so the check does not leave
            ' the file locked itself. This runs on both paths, including the early Return True.
            If stream IsNot Nothing Then stream.Close()

        End Try

        'Do NOT change end lines, used in replace logic.
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(IsFileLockedOrReadonly)} END")
        Return False

        'IsFileLocked END

    End Function

    ''' <summary>
    ''' This function adds option label to all object that have options defined.
    ''' </summary>
    Public Sub AddAllOptionLabels(Optional db As Database = Nothing)

        'AddAllOptionLabels START

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(AddAllOptionLabels)} START")

        ' Labels are deleted before they are re-added, and the two calls must stay in this order.
        DeleteAllOptionLabels(Nothing, True, db)
        AddAllOptionLabels(UserInput.GetSelectedObjectIds, False, db)

        If db Is Nothing Then
            ' Only the active document has an editor to regenerate. When a side database is
            ' passed, no regen is done here.
            Application.DocumentManager.MdiActiveDocument.Editor.Regen()
        End If

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(AddAllOptionLabels)} END")

        'AddAllOptionLabels END

    End Sub

    ''' <summary>
    ''' This function replace option rules in layers, obj, poly, location, text, and option label if found.
    ''' </summary>
    Public Sub FindAndReplaceOptionRule(findWhat As String, replaceWith As String, file As FileModel, doc As Document, lspecfile As String, ByRef ReportMessages As List(Of String), Optional db As Database = Nothing)

        ' turnOnAllOptionLabel is passed ByRef through all six steps, and a change in any step
        ' sets it. This lets labels be rebuilt once at the end rather than after each step. Every
        ' step writes its heading to ReportMessages even when it changes nothing.
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(FindAndReplaceOptionRule)} START")

        Dim turnOnAllOptionLabel As Boolean = False

        '//Replace Object & Ent Option Rules
        FindAndReplaceObjectOpts(db, ReportMessages, findWhat, replaceWith, lspecfile, turnOnAllOptionLabel)

        '//Replace Property Option Rules
        FindAndReplacePropertyOpts(db, ReportMessages, findWhat, replaceWith, lspecfile, turnOnAllOptionLabel)

        '//Replace TextOpt Rules
        FindAndReplaceTextOpts(db, ReportMessages, findWhat, replaceWith, lspecfile, turnOnAllOptionLabel)

        '//Replace LocationOpt Rules
        FindAndReplaceLocationOpts(db, ReportMessages, findWhat, replaceWith, lspecfile, turnOnAllOptionLabel)

        '//Replace Poly Option Rules on both the Poly, and all content (lines,arcs,text,etc.) inside the poly
        FindAndReplacePolyOpts(db, ReportMessages, findWhat, replaceWith, lspecfile, turnOnAllOptionLabel)

        '//Replace LayerOpt Rules
        FindAndReplaceLayerOpts(db, ReportMessages, findWhat, replaceWith, lspecfile, turnOnAllOptionLabel, file, doc)

        '//Turn on Option Label for ALL Objs if any part of this routine changed a rule!
        If turnOnAllOptionLabel Then
            AddAllOptionLabels(db)
        End If

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(FindAndReplaceOptionRule)} END")

    End Sub

    ''' <summary>
    ''' This function replaces layer options if found. Also adds each replaced rule to the report messages.
    ''' </summary>
    Private Sub FindAndReplaceLayerOpts(db As Database, ByRef ReportMessages As List(Of String), findWhat As String, replaceWith As String, lspecfile As String, ByRef turnOnAllOptionLabel As Boolean, file As FileModel, doc As Document)

        'FindAndReplaceLayerOpts START

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(FindAndReplaceLayerOpts)} START")

        'Add Heading
        ReportMessages.Add("")
        ReportMessages.Add("Layer Options Settings:")

        'Get each layer and find its optionrule
        Dim layers As New List(Of LayerModel)
        ' For an opened file, layers are read from its document's database instead of db.
        For Each layer As LayerModel In DwgTools.GetLayers(If(file.IsOpened, doc.Database, db), True)
            ' Layers that depend on an external reference are skipped.
            If Not layer.LayerTableRecord.IsDependent Then
                layers.Add(layer)
            End If
        Next

        'Modify each optionrule if found.
        For Each layer As LayerModel In layers

            Dim layerOpt As LayerOpt = GetLayerOpt(layer.LayerTableRecord)

            If layerOpt IsNot Nothing Then

                'Init
                Dim saveOpt As Boolean = False
                ' The old values are captured before the rules are overwritten, because the report
                ' lines need them.
                Dim oldRule As String = layerOpt.Rule
                Dim oldElseIfRule As String = layerOpt.ElseIfRule
                ' The rule is lower-cased and padded with one space on each side before the
                ' replace. This lets a findWhat with surrounding spaces match a whole word at the
                ' start or end as well. For example, rule "A and B" with findWhat " a " and
                ' replaceWith " c " gives " c and b ". findWhat itself is not lower-cased, so a
                ' findWhat containing capitals never matches.
                Dim newRule As String = (" " & layerOpt.Rule.ToLower & " ").Replace(findWhat, replaceWith)

                'If rule changed then set new value
                If Trim(layerOpt.Rule.ToLower) <> Trim(newRule.ToLower) Then

                    'Save the opt and set the AllOptionLabel flag = TRUE
                    saveOpt = True

                    'Rules are pre-validated.
                    layerOpt.Rule = (New OptRule(lspecfile, newRule)).GetRuleString()

                    ReportMessages.Add(String.Format("({2}) : Old = {0}    New = {1}", oldRule, layerOpt.Rule, layer.Name))

                End If

                'Init
                Dim newElseIfRule As String = (" " & layerOpt.ElseIfRule.ToLower & " ").Replace(findWhat, replaceWith)

                'Else if rule changed then set new value
                If Trim(layerOpt.ElseIfRule.ToLower) <> Trim(newElseIfRule.ToLower) Then

                    'Save the opt and set the AllOptionLabel flag = TRUE
                    saveOpt = True

                    'Rules are pre-validated.
                    layerOpt.ElseIfRule = (New OptRule(lspecfile, newElseIfRule)).GetRuleString()

                    ReportMessages.Add(String.Format("({2}) : Old = {0}    New = {1}", oldElseIfRule, layerOpt.ElseIfRule, layer.Name))

                End If

                ' The layer opt is saved once, even when both the rule and the else-if rule
                ' changed.
                If saveOpt Then

                    'Set the AllOptionLabel flag = TRUE
                    turnOnAllOptionLabel = True

                    Dim rMsg As String = ""
                    SaveLayerOpt(doc, layer.LayerTableRecord, layerOpt, db, rMsg, True)

                    'Add messages
                    If Not String.IsNullOrEmpty(rMsg) Then ReportMessages.Add(rMsg)

                End If

            End If

        Next

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(FindAndReplaceLayerOpts)} END")

    End Sub

    ''' <summary>
    ''' This function replace poly options if found.
    ''' </summary>
    Private Sub FindAndReplacePolyOpts(db As Database, ByRef ReportMessages As List(Of String), findWhat As String, replaceWith As String, lspecfile As String, ByRef turnOnAllOptionLabel As Boolean)

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(FindAndReplacePolyOpts)} START")

        'Add Heading
        ReportMessages.Add("")
        ReportMessages.Add("Poly Options:")

        For Each po As PolyOpt In DwgTools.GetAllPolyOpts(Nothing, False, db)

            'Do NOT modify the MODEL observable collection!
            Dim condsToRemove As New List(Of PolyOptCond)
            Dim saveOpt As Boolean = False

            ' Conditions emptied by the rewrite are collected here and removed after the loop.
            ' Removing them from po.Conditions inside this For Each would break the enumeration.
            For Each Cond As PolyOptCond In po.Conditions

                'Init
                Dim oldCondRule As String
                Dim newCondRule As String = (" " & Cond.Rule.ToLower & " ").Replace(findWhat, replaceWith)

                If Trim(Cond.Rule.ToLower) <> Trim(newCondRule.ToLower) Then

                    oldCondRule = Cond.Rule
                    saveOpt = True

                    Cond.Rule = (New OptRule(lspecfile, newCondRule)).GetRuleString()

                    If String.IsNullOrEmpty(Cond.Rule) Then
                        'LayerOpt is empty so add it to the condsToRemove observable collection
                        'which will be used in a later step to remove the optrule from the poly
                        condsToRemove.Add(Cond)
                    End If

                    ' An emptied condition is still reported, with an empty New value.
                    ReportMessages.Add(String.Format(po.Polyline.ObjectId.ToString & " : Old = {0}    New = {1}", oldCondRule, Cond.Rule))

                End If

            Next '//Next Option Ruls Cond

            If saveOpt Then

                '//Set the RegenEntList to TRUE
                turnOnAllOptionLabel = True

                Dim rMsg As String = ""

                For Each removeCond As PolyOptCond In condsToRemove
                    po.Conditions.Remove(removeCond)
                Next

                ' When no conditions are left, the extension dictionary is removed instead of
                ' saving an empty opt.
                If po.Conditions.Count < 1 Then
                    '//Poly has no option rule so remove the extension dictionary
                    DwgTools.RemoveExtDict(po.Polyline, CStr(GarbeRenDefaults.PolyOptDictName), db, rMsg, True)
                Else
                    SavePolyOpt(po.Polyline, po, db, rMsg, True)
                End If

                'Add messages
                If Not String.IsNullOrEmpty(rMsg) Then ReportMessages.Add(rMsg)

            End If
        Next

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(FindAndReplacePolyOpts)} END")

    End Sub

    ''' <summary>
    ''' This function replace location options if found.
    ''' </summary>
    Private Sub FindAndReplaceLocationOpts(db As Database, ByRef ReportMessages As List(Of String), findWhat As String, replaceWith As String, lspecfile As String, ByRef turnOnAllOptionLabel As Boolean)

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(FindAndReplaceLocationOpts)} START")

        'Add Heading
        ReportMessages.Add("")
        ReportMessages.Add("Location Options:")

        ' Same steps as FindAndReplacePolyOpts: padded lower-case replace, then report, then
        ' remove emptied conditions after the loop. Finally the opt is saved, or its extension
        ' dictionary is removed when no conditions remain.
        For Each locOpt As LocationOpt In DwgTools.GetAllLocationOpt(Nothing, False, db)

            'Do NOT modify the MODEL observable collection!
            Dim condsToRemove As New List(Of LocationOptCond)
            Dim saveOpt As Boolean = False

            For Each locCond As LocationOptCond In locOpt.Conditions

                'Init
                Dim oldCondRule As String
                Dim newCondRule As String = (" " & locCond.Rule.ToLower & " ").Replace(findWhat, replaceWith)

                If Trim(locCond.Rule.ToLower) <> Trim(newCondRule.ToLower) Then

                    oldCondRule = locCond.Rule
                    saveOpt = True

                    locCond.Rule = (New OptRule(lspecfile, newCondRule)).GetRuleString()

                    If String.IsNullOrEmpty(locCond.Rule) Then
                        'LayerOpt is empty so add it to the condsToRemove observable collection
                        'which will be used in a later step to remove the optrule from the poly
                        condsToRemove.Add(locCond)
                    End If

                    ReportMessages.Add(String.Format(locOpt.Ent.Id.ToString & " : Old = {0}    New = {1}", oldCondRule, locCond.Rule))

                End If

            Next

            If saveOpt Then

                '//Set the RegenEntList to TRUE
                turnOnAllOptionLabel = True

                Dim rMsg As String = ""

                For Each removeCond As LocationOptCond In condsToRemove
                    locOpt.Conditions.Remove(removeCond)
                Next

                If locOpt.Conditions.Count < 1 Then
                    '//Poly has no option rule so remove the extension dictionary
                    DwgTools.RemoveExtDict(locOpt.Ent, CStr(GarbeRenDefaults.LocationOptDictName), db, rMsg, True)
                Else
                    SaveLocationOpt(locOpt.Ent, locOpt, db, rMsg, True)
                End If

                'Add messages
                If Not String.IsNullOrEmpty(rMsg) Then ReportMessages.Add(rMsg)

            End If

        Next

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(FindAndReplaceLocationOpts)} END")

    End Sub

    ''' <summary>
    ''' This function replace text options if found.
    ''' </summary>
    Private Sub FindAndReplaceTextOpts(db As Database, ByRef ReportMessages As List(Of String), findWhat As String, replaceWith As String, lspecfile As String, ByRef turnOnAllOptionLabel As Boolean)

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(FindAndReplaceTextOpts)} START")

        'Add Heading
        ReportMessages.Add("")
        ReportMessages.Add("Text Options:")

        ' Same steps as FindAndReplacePolyOpts, applied to text opts and the TextOptDictName
        ' extension dictionary.
        For Each textOpt As TextOpt In DwgTools.GetAllTextOpts(Nothing, False, db)

            'Do NOT modify the MODEL observable collection!
            Dim condsToRemove As New List(Of TextOptCond)
            Dim saveOpt As Boolean = False

            For Each textCond As TextOptCond In textOpt.Conditions

                'Init
                Dim oldCondRule As String
                Dim newCondRule As String = (" " & textCond.Rule.ToLower & " ").Replace(findWhat, replaceWith)

                If Trim(textCond.Rule.ToLower) <> Trim(newCondRule.ToLower) Then
                    oldCondRule = textCond.Rule
                    saveOpt = True

                    textCond.Rule = (New OptRule(lspecfile, newCondRule)).GetRuleString()
                    If String.IsNullOrEmpty(textCond.Rule) Then
                        'layerOpt is empty so add it to the condsToRemove observable collection
                        'which will be used in a later step to remove the optrule from the poly
                        condsToRemove.Add(textCond)
                    End If


                    ReportMessages.Add(String.Format(textOpt.Ent.Id.ToString & " : Old = {0}    New = {1}", oldCondRule, textCond.Rule))

                End If

            Next

            If saveOpt Then

                '//Set the RegenEntList to TRUE
                turnOnAllOptionLabel = True

                Dim rMsg As String = ""

                For Each removeCond As TextOptCond In condsToRemove
                    textOpt.Conditions.Remove(removeCond)
                Next

                If textOpt.Conditions.Count < 1 Then
                    '//Poly has no option rule so remove the extension dictionary
                    DwgTools.RemoveExtDict(textOpt.Ent, CStr(GarbeRenDefaults.TextOptDictName), db, rMsg, True)
                Else
                    SaveTextOpt(textOpt.Ent, textOpt, db, rMsg, True)
                End If

                'Add messages
                If Not String.IsNullOrEmpty(rMsg) Then ReportMessages.Add(rMsg)

            End If

        Next

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(FindAndReplaceTextOpts)} END")

    End Sub

    ''' <summary>
    ''' This function replaces property options if found.
    ''' </summary>
    Private Sub FindAndReplacePropertyOpts(db As Database, ByRef ReportMessages As List(Of String), findWhat As String, replaceWith As String, lspecfile As String, ByRef turnOnAllOptionLabel As Boolean)

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(FindAndReplacePropertyOpts)} START")

        'Add Heading
        ReportMessages.Add("")
        ReportMessages.Add("Property Options:")
        '//This function adds messages to ReportMessages about changes to PropertyOpt

        For Each proOpt As PropertyOpt In DwgTools.GetAllPropertyOpts(Nothing, False, db)

            'Do NOT modify the MODEL observable collection!
            Dim condsToRemove As New List(Of PropertyOptCond)
            ' Same steps as FindAndReplacePolyOpts, applied to property opts and the
            ' PropertyOptDictName extension dictionary.
            Dim saveOpt As Boolean = False

            For Each proCond As PropertyOptCond In proOpt.Conditions

                'Init
                Dim oldCondRule As String
                Dim newCondRule As String = (" " & proCond.Rule.ToLower & " ").Replace(findWhat, replaceWith)

                If Trim(proCond.Rule.ToLower) <> Trim(newCondRule.ToLower) Then

                    oldCondRule = proCond.Rule
                    saveOpt = True

                    proCond.Rule = (New OptRule(lspecfile, newCondRule)).GetRuleString()
                    If String.IsNullOrEmpty(proCond.Rule) Then
                        'layerOpt is empty so add it to the condsToRemove observable collection
                        'which will be used in a later step to remove the optrule from the poly
                        condsToRemove.Add(proCond)
                    End If


                    ReportMessages.Add(String.Format(proOpt.Ent.Id.ToString & " : Old = {0}    New = {1}", oldCondRule, proCond.Rule))

                End If

            Next

            If saveOpt Then

                '//Set the RegenEntList to TRUE
                turnOnAllOptionLabel = True

                Dim rMsg As String = ""

                For Each removeCond As PropertyOptCond In condsToRemove
                    proOpt.Conditions.Remove(removeCond)
                Next

                If proOpt.Conditions.Count < 1 Then
                    '//Poly has no option rule so remove the extension dictionary
                    DwgTools.RemoveExtDict(proOpt.Ent, CStr(GarbeRenDefaults.PropertyOptDictName), db, rMsg, True)
                Else
                    SavePropertyOpt(proOpt.Ent, proOpt, db, rMsg, True)
                End If

                'Add messages
                If Not String.IsNullOrEmpty(rMsg) Then ReportMessages.Add(rMsg)

            End If

        Next

        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(FindAndReplacePropertyOpts)} END")

    End Sub

End Module
