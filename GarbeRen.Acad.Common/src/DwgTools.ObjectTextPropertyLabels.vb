' Builds colored multi-line MText labels that describe the object, text or property options
' attached to drawing entities, and places them in model space through AddInPlaceOptLabel on a
' label layer. The AddAll methods switch the working database, load project settings from the
' stored XML, make sure the label layer exists, merge entities whose options match into one group,
' and label every group in a single transaction. The single-option and Refresh methods do not
' merge; the Refresh methods first delete the labels stored under their kind's dictionary name.
' Every label builder reads module-level color strings, which ErrorsOnly overwrites with the error
' color.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports GarbeRen.Acad.Common.ExtensionMethods

Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.Constants
Imports GarbeRen.Logging

Imports System.Reflection

Partial Public Module DwgTools


#Region "Object Opt Labels"
    ''' <summary>
    ''' Builds one label per object option and anchors it to every entity in opt.Ents, skipping
    ''' options with an empty Rule. Each brace group carries its own color string, and \P starts a
    ''' new MText line. For Rule "A", ElseIfRule "B", ElseIfLayer "L" and ReleaseAnchor set, the
    ''' label reads "Keep If A", then "Else If B Then L + RELEASE".
    ''' </summary>
    Public Sub AddObjectOptLabels(Opts As List(Of ObjectOpt), ms As BlockTableRecord, tr As Transaction, LabelLayerId As ObjectId,
                                  ps As ProjectSettings, Optional ErrorsOnly As Boolean = False, Optional db As Database = Nothing)
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(AddObjectOptLabels)} START")
        If db Is Nothing Then db = HostApplicationServices.WorkingDatabase

        For Each opt In Opts
            If String.IsNullOrEmpty(opt.Rule) Then Continue For

            ' The color strings are module-level fields, so this overwrite stays in effect after
            ' the call returns, until something assigns them again; preSuffixColor is left as it
            ' is here.
            If ErrorsOnly = True Then
                generalColor = errorColor
                ruleColor = errorColor
                releaseAnchorColor = errorColor
            End If

            Dim labelText As String = ""

            'Conditions
            Dim conText As String = "{" & generalColor & "Keep If}" & " {" & ruleColor & opt.Rule & "}"
            ' AndAlso binds tighter than OrElse, so the Else If line appears when both ElseIfRule
            ' and the ElseIfLayer name are set, or whenever ReleaseAnchor is true; with
            ' ReleaseAnchor alone, the line prints whatever ElseIfRule holds, even if it is empty.
            If Not String.IsNullOrEmpty(opt.ElseIfRule) AndAlso Not String.IsNullOrEmpty(opt.ElseIfLayer.Name) OrElse opt.ReleaseAnchor = True Then
                conText &= "\P" & "{" & generalColor & "Else If}" & " {" & ruleColor & opt.ElseIfRule & "} {" & generalColor & "Then}"
                If Not String.IsNullOrEmpty(opt.ElseIfLayer.Name) Then conText &= " {" & releaseAnchorColor & opt.ElseIfLayer.Name & "}"
                If opt.ReleaseAnchor = True Then
                    ' The "+" separator is written only when both a layer name and RELEASE follow
                    ' Then.
                    If Not String.IsNullOrEmpty(opt.ElseIfLayer.Name) Then conText &= " {" & generalColor & "+}"
                    conText &= " {" & releaseAnchorColor & "RELEASE}"
                End If
            End If

            'Label Text
            labelText = conText

            ' Each option kind stores its labels under its own dictionary name, and the Refresh
            ' methods use that name to delete only their own kind.
            AddInPlaceOptLabel(ms, tr, LabelLayerId, opt.Ents.ToList, labelText, GarbeRenDefaults.ObjectOptionLabelDictName, ps, db)

        Next
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(AddObjectOptLabels)} END")
    End Sub

    ''' <summary>
    ''' Labels the text options of every entity in the drawing, or only of entities listed in ObjIds
    ''' when it is not Nothing; entities with duplicate options share one label.
    ''' </summary>
    Public Sub AddAllTextOptLabels(ObjIds As List(Of ObjectId), Optional ErrorsOnly As Boolean = False, Optional db As Database = Nothing)
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(AddAllTextOptLabels)} START")
        Dim storeDb As Database = Nothing

        Try
            ' SetWorkingDatabase returns the database that was current, and the Finally block
            ' switches back to it.
            storeDb = SetWorkingDatabase(db)

            Dim lsxml As String = GarbeRenDefaults.GetGarbeRenXML
            If lsxml Is Nothing Then lsxml = ""
            Dim ps As ProjectSettings = GarbeRenXml.GetProjectSettings(lsxml)

            ' The normal label layer is created if missing, even when ErrorsOnly then switches
            ' LabelLayerId to the error layer below.
            Dim LabelLayerId As ObjectId = GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.OptionLabelLayerName)
            If LabelLayerId.IsValid = False Then
                LabelLayerId = CreateLayer(GarbeRenDefaults.OptionLabelLayerName, GarbeRenDefaults.OptionLabelLayerColor.ColorIndex, "", False, HostApplicationServices.WorkingDatabase)
            End If

            If ErrorsOnly Then
                LabelLayerId = GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.ErrorOptLabelLayerName)
                If LabelLayerId.IsValid = False Then
                    LabelLayerId = CreateLayer(GarbeRenDefaults.ErrorOptLabelLayerName, GarbeRenDefaults.ErrorOptLabelLayerColor.ColorIndex, "", False, HostApplicationServices.WorkingDatabase)
                End If
            End If

            'Add consolidted opts
            Dim uniqueOpts As New List(Of TextOpt)
            ' The db argument is passed through unchanged here, while the calls after it use
            ' HostApplicationServices.WorkingDatabase as set above.
            For Each opt In GetAllTextOpts(Nothing, ErrorsOnly, db)
                ' A Nothing ObjIds means no filter; otherwise the entity is kept only if its
                ' ObjectId appears in the list, found by a linear scan.
                If ObjIds Is Nothing OrElse ObjIds.Where(Function(id) id = opt.Ent.ObjectId).Count > 0 Then
                    ' GetTextOpt builds a TextOpt from the entity, and that object, not the
                    ' enumerated one, becomes the group that collects matching entities.
                    Dim textOpt As TextOpt = GetTextOpt(opt.Ent, HostApplicationServices.WorkingDatabase)
                    ' Grouping keeps the first match: if texts A, B and C arrive in that order and
                    ' A and C have matching options, uniqueOpts ends as [A with Ents {A, C}, B
                    ' with Ents {B}], giving two labels instead of three.
                    Dim dupOpt As TextOpt = textOpt.FindDuplicate(uniqueOpts, True, ps)
                    If dupOpt Is Nothing Then
                        textOpt.Ents.Add(opt.Ent)
                        uniqueOpts.Add(textOpt)
                    Else
                        dupOpt.Ents.Add(opt.Ent)
                    End If
                End If
            Next

            ' All groups are labelled inside one transaction, so the labels are committed
            ' together, and if an AutoCAD exception escapes before Commit, none of them are.
            Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForWrite)
                AddTextOptLabels(uniqueOpts, ms, tr, LabelLayerId, ps, ErrorsOnly, HostApplicationServices.WorkingDatabase)
                ' Runs after the labels are built and before Commit, following any ErrorsOnly
                ' overwrite of the shared colors in AddTextOptLabels.
                SetDefaultAutoCAD_Colors()
                tr.Commit()
            End Using

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ' trap any possible Autocad error and exit gracefully.
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
        Finally
            ' Restores the database captured before the switch, whether or not an exception was
            ' caught.
            storeDb = SetWorkingDatabase(storeDb)
        End Try
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(AddAllTextOptLabels)} END")
    End Sub

    ''' <summary>
    ''' Labels a single text option on the normal label layer in the working database, without
    ''' grouping or deleting existing labels.
    ''' </summary>
    Public Sub AddTextOptLabel(opt As TextOpt)
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(AddTextOptLabel)} START")
        Dim lsxml As String = GarbeRenDefaults.GetGarbeRenXML
        If lsxml Is Nothing Then lsxml = ""
        Dim ps As ProjectSettings = GarbeRenXml.GetProjectSettings(lsxml)

        ' An option with no entities is anchored to its own Ent; this adds to the caller's list,
        ' so the change remains visible afterwards.
        If opt.Ents.Count < 1 Then opt.Ents.Add(opt.Ent)
        Dim LabelLayerId As ObjectId = GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.OptionLabelLayerName)
        If LabelLayerId.IsValid = False Then
            LabelLayerId = CreateLayer(GarbeRenDefaults.OptionLabelLayerName, GarbeRenDefaults.OptionLabelLayerColor.ColorIndex, "", False, Nothing)
        End If

        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
            Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForWrite)
            Dim Opts As New List(Of TextOpt)
            Opts.Add(opt)
            ' ErrorsOnly and db take their defaults, so AddTextOptLabels keeps the current shared
            ' colors and falls back to the working database.
            AddTextOptLabels(Opts, ms, tr, LabelLayerId, ps)
            tr.Commit()
        End Using
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(AddTextOptLabel)} END")
    End Sub


    ''' <summary>
    ''' Replaces all text option labels in db with labels for TextOpts, each option labelling its
    ''' own Ents as given, with no merging of duplicates.
    ''' </summary>
    Public Sub RefreshTextOptLabels(TextOpts As List(Of TextOpt), Optional db As Database = Nothing)
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(RefreshTextOptLabels)} START")
        If db Is Nothing Then db = HostApplicationServices.WorkingDatabase
        Dim lsxml As String = GarbeRenDefaults.GetGarbeRenXML
        If lsxml Is Nothing Then lsxml = ""
        Dim ps As ProjectSettings = GarbeRenXml.GetProjectSettings(lsxml)

        Dim LabelLayerId As ObjectId = GetLayerId(db, GarbeRenDefaults.OptionLabelLayerName)
        If LabelLayerId.IsValid = False Then
            LabelLayerId = CreateLayer(GarbeRenDefaults.OptionLabelLayerName, GarbeRenDefaults.OptionLabelLayerColor.ColorIndex, "", False, db)
        End If

        ' Deletion runs before the transaction that adds the new labels; without it the old labels
        ' would remain beside the new ones.
        DeleteOptionLabels(GarbeRenDefaults.TextOptionLabelDictName, Nothing, db)

        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForWrite)
            AddTextOptLabels(TextOpts, ms, tr, LabelLayerId, ps, db:=db)
            tr.Commit()
        End Using
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(RefreshTextOptLabels)} END")
    End Sub

    ''' <summary>
    ''' Builds one label per text option from its ordered Conditions. For conditions [{Rule "A",
    ''' Prefix "P"}, {Rule "B", ReplaceText true, Text "T"}] the lines are "If A Then", "Prefix =
    ''' P", "If B Then", "Text = T", each detail line led by the Chr(149) character.
    ''' </summary>
    Public Sub AddTextOptLabels(Opts As List(Of TextOpt), ms As BlockTableRecord, tr As Transaction, LabelLayerId As ObjectId,
                                ps As ProjectSettings, Optional ErrorsOnly As Boolean = False, Optional db As Database = Nothing)
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(AddTextOptLabels)} START")
        If db Is Nothing Then db = HostApplicationServices.WorkingDatabase

        For Each opt In Opts
            ' Only the first condition's Rule is checked; later conditions are printed even if
            ' their Rule is empty.
            If opt.Conditions Is Nothing OrElse opt.Conditions.Count < 1 OrElse String.IsNullOrEmpty(opt.Conditions.Item(0).Rule) Then Continue For

            ' Same shared-color overwrite as in AddObjectOptLabels, here also covering
            ' preSuffixColor but not releaseAnchorColor.
            If ErrorsOnly = True Then
                generalColor = errorColor
                ruleColor = errorColor
                preSuffixColor = errorColor
            End If

            Dim labelText As String = ""

            'Conditions
            Dim conText As String = "{" & generalColor & "If}" & " {" & ruleColor & opt.Conditions(0).Rule & "} {" & generalColor & "Then}"
            If Not String.IsNullOrEmpty(opt.Conditions(0).Prefix) Then conText &= "\P" & "{" & preSuffixColor & Chr(149) & " Prefix} {" & generalColor & "=} {" & preSuffixColor & opt.Conditions(0).Prefix & "}"
            ' The Text line depends on the ReplaceText flag rather than on Text being non-empty,
            ' so an empty replacement still shows "Text ="; Prefix and Suffix lines appear only
            ' when non-empty.
            If opt.Conditions(0).ReplaceText = True Then conText &= "\P" & "{" & preSuffixColor & Chr(149) & " Text} {" & generalColor & "=} {" & preSuffixColor & opt.Conditions(0).Text & "}"
            If Not String.IsNullOrEmpty(opt.Conditions(0).Suffix) Then conText &= "\P" & "{" & preSuffixColor & Chr(149) & " Suffix} {" & generalColor & "=} {" & preSuffixColor & opt.Conditions(0).Suffix & "}"
            If opt.Conditions.Count > 1 Then
                ' Starts at 1 because the first condition was rendered above; each further
                ' condition opens its own If line.
                For c As Integer = 1 To opt.Conditions.Count - 1
                    conText &= "\P" & "{" & generalColor & "If}" & " {" & ruleColor & opt.Conditions(c).Rule & "} {" & generalColor & "Then}"
                    If Not String.IsNullOrEmpty(opt.Conditions(c).Prefix) Then conText &= "\P" & "{" & preSuffixColor & Chr(149) & " Prefix} {" & generalColor & "=} {" & preSuffixColor & opt.Conditions(c).Prefix & "}"
                    If opt.Conditions(c).ReplaceText = True Then conText &= "\P" & "{" & preSuffixColor & Chr(149) & " Text} {" & generalColor & "=} {" & preSuffixColor & opt.Conditions(c).Text & "}"
                    If Not String.IsNullOrEmpty(opt.Conditions(c).Suffix) Then conText &= "\P" & "{" & preSuffixColor & Chr(149) & " Suffix} {" & generalColor & "=} {" & preSuffixColor & opt.Conditions(c).Suffix & "}"
                Next
            End If

            'Label Text
            labelText = conText

            ' opt.Ents.ToList hands AddInPlaceOptLabel a separate list, so changes to that list do
            ' not alter opt.Ents.
            AddInPlaceOptLabel(ms, tr, LabelLayerId, opt.Ents.ToList, labelText, GarbeRenDefaults.TextOptionLabelDictName, ps, db)

        Next
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(AddTextOptLabels)} END")
    End Sub

    ''' <summary>
    ''' Property counterpart of AddAllTextOptLabels, with the same database switch, layer choice,
    ''' ObjIds filter, first-match grouping and single transaction.
    ''' </summary>
    Public Sub AddAllPropertyOptLabels(ObjIds As List(Of ObjectId), Optional ErrorsOnly As Boolean = False, Optional db As Database = Nothing)
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(AddAllPropertyOptLabels)} START")
        Dim storeDb As Database = Nothing

        Try
            storeDb = SetWorkingDatabase(db)

            Dim lsxml As String = GarbeRenDefaults.GetGarbeRenXML
            If lsxml Is Nothing Then lsxml = ""
            Dim ps As ProjectSettings = GarbeRenXml.GetProjectSettings(lsxml)

            Dim LabelLayerId As ObjectId = GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.OptionLabelLayerName)
            If LabelLayerId.IsValid = False Then
                LabelLayerId = CreateLayer(GarbeRenDefaults.OptionLabelLayerName, GarbeRenDefaults.OptionLabelLayerColor.ColorIndex, "", False, HostApplicationServices.WorkingDatabase)
            End If

            If ErrorsOnly Then
                LabelLayerId = GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.ErrorOptLabelLayerName)
                If LabelLayerId.IsValid = False Then
                    LabelLayerId = CreateLayer(GarbeRenDefaults.ErrorOptLabelLayerName, GarbeRenDefaults.ErrorOptLabelLayerColor.ColorIndex, "", False, HostApplicationServices.WorkingDatabase)
                End If
            End If

            'Add consolidated opts
            Dim uniqueOpts As New List(Of PropertyOpt)
            For Each popt In GetAllPropertyOpts(Nothing, ErrorsOnly, db)
                If ObjIds Is Nothing OrElse ObjIds.Where(Function(id) id = popt.Ent.ObjectId).Count > 0 Then
                    Dim propOpt As PropertyOpt = GetPropertyOpt(popt.Ent, HostApplicationServices.WorkingDatabase)
                    ' This FindDuplicate overload takes a fourth argument, passed as Nothing; a
                    ' match adds the entity to the existing group instead of creating another
                    ' label.
                    Dim dupOpt As PropertyOpt = propOpt.FindDuplicate(uniqueOpts, True, ps, Nothing)
                    If dupOpt Is Nothing Then
                        propOpt.Ents.Add(popt.Ent)
                        uniqueOpts.Add(propOpt)
                    Else
                        dupOpt.Ents.Add(popt.Ent)
                    End If
                End If
            Next

            Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
                Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForWrite)
                AddPropertyOptLabels(uniqueOpts, ms, tr, LabelLayerId, ps, ErrorsOnly, db:=HostApplicationServices.WorkingDatabase)
                SetDefaultAutoCAD_Colors()
                tr.Commit()
            End Using

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ' trap any possible Autocad error and exit gracefully.
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
        Finally
            storeDb = SetWorkingDatabase(storeDb)
        End Try
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(AddAllPropertyOptLabels)} END")
    End Sub

    ''' <summary>
    ''' Labels one property option directly, without grouping or deleting existing labels, filling
    ''' an empty Ents with opt.Ent first.
    ''' </summary>
    Public Sub AddPropertyOptLabel(opt As PropertyOpt)
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(AddPropertyOptLabel)} START")
        Dim lsxml As String = GarbeRenDefaults.GetGarbeRenXML
        If lsxml Is Nothing Then lsxml = ""
        Dim ps As ProjectSettings = GarbeRenXml.GetProjectSettings(lsxml)

        If opt.Ents.Count < 1 Then opt.Ents.Add(opt.Ent)
        Dim LabelLayerId As ObjectId = GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.OptionLabelLayerName)
        If LabelLayerId.IsValid = False Then
            LabelLayerId = CreateLayer(GarbeRenDefaults.OptionLabelLayerName, GarbeRenDefaults.OptionLabelLayerColor.ColorIndex, "", False, Nothing)
        End If

        Using tr As Transaction = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
            Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForWrite)
            Dim Opts As New List(Of PropertyOpt)
            Opts.Add(opt)
            ' Passing db:=Nothing makes AddPropertyOptLabels use the working database, the same
            ' one the transaction was started on.
            AddPropertyOptLabels(Opts, ms, tr, LabelLayerId, ps, db:=Nothing)
            tr.Commit()
        End Using
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(AddPropertyOptLabel)} END")
    End Sub

    ''' <summary>
    ''' Replaces all property option labels in db with labels for PropertyOpts, one per option as
    ''' given.
    ''' </summary>
    Public Sub RefreshPropertyOptLabels(PropertyOpts As List(Of PropertyOpt), Optional db As Database = Nothing)
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(RefreshPropertyOptLabels)} START")
        If db Is Nothing Then db = HostApplicationServices.WorkingDatabase
        Dim lsxml As String = GarbeRenDefaults.GetGarbeRenXML
        If lsxml Is Nothing Then lsxml = ""
        Dim ps As ProjectSettings = GarbeRenXml.GetProjectSettings(lsxml)

        Dim LabelLayerId As ObjectId = GetLayerId(db, GarbeRenDefaults.OptionLabelLayerName)
        If LabelLayerId.IsValid = False Then
            LabelLayerId = CreateLayer(GarbeRenDefaults.OptionLabelLayerName, GarbeRenDefaults.OptionLabelLayerColor.ColorIndex, "", False, db)
        End If

        ' Only labels under the property-option dictionary name are removed, so text and object
        ' option labels stay in place.
        DeleteOptionLabels(GarbeRenDefaults.PropertyOptionLabelDictName, Nothing, db)

        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForWrite)
            AddPropertyOptLabels(PropertyOpts, ms, tr, LabelLayerId, ps, db:=db)
            tr.Commit()
        End Using
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(RefreshPropertyOptLabels)} END")
    End Sub

    ''' <summary>
    ''' Builds one label per property option with one line per condition. For conditions [{Rule "A",
    ''' property Width, value 2}, {Rule "B", property Layer, value X}] the lines read "If A Then
    ''' Width = 2" and "If B Then Layer = X". Options with no conditions or an empty first Rule are
    ''' skipped.
    ''' </summary>
    Public Sub AddPropertyOptLabels(Opts As List(Of PropertyOpt), ms As BlockTableRecord, tr As Transaction, LabelLayerId As ObjectId,
                                    ps As ProjectSettings, Optional ErrorsOnly As Boolean = False, Optional db As Database = Nothing)
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(AddPropertyOptLabels)} START")
        If db Is Nothing Then db = HostApplicationServices.WorkingDatabase

        For Each opt In Opts
            If opt.Conditions Is Nothing OrElse opt.Conditions.Count < 1 OrElse String.IsNullOrEmpty(opt.Conditions.Item(0).Rule) Then Continue For

            ' The property name and value are drawn with releaseAnchorColor, so this overwrite
            ' turns them to the error color as well.
            If ErrorsOnly = True Then
                generalColor = errorColor
                ruleColor = errorColor
                releaseAnchorColor = errorColor
            End If

            Dim labelText As String = ""

            'Conditions
            Dim conText As String = "{" & generalColor & "If}" & " {" & ruleColor & opt.Conditions(0).Rule & "} {" & generalColor & "Then} {" & releaseAnchorColor & opt.Conditions(0).SelProperty.Name & "} {" & generalColor & "=} {" & releaseAnchorColor & opt.Conditions(0).OptValue & "}"
            If opt.Conditions.Count > 1 Then
                For c As Integer = 1 To opt.Conditions.Count - 1
                    conText &= "\P" & "{" & generalColor & "If}" & " {" & ruleColor & opt.Conditions(c).Rule & "} {" & generalColor & "Then} {" & releaseAnchorColor & opt.Conditions(c).SelProperty.Name & "} {" & generalColor & "=} {" & releaseAnchorColor & opt.Conditions(c).OptValue & "}"
                Next
            End If

            'Label Text
            labelText = conText

            ' Labels go under the property-option dictionary name, the one
            ' RefreshPropertyOptLabels deletes.
            AddInPlaceOptLabel(ms, tr, LabelLayerId, opt.Ents.ToList, labelText, GarbeRenDefaults.PropertyOptionLabelDictName, ps, db)

        Next
        LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(AddPropertyOptLabels)} END")
    End Sub
#End Region

End Module
