' Reads and writes option records kept in the extension dictionaries of AutoCAD layers and
' entities. Each record is a named sub-dictionary holding one Xrecord whose values are, in order,
' the rule text, the else-if rule text, an else-if layer reference (a hard pointer or empty text),
' and, for entities, a fourth value read as ReleaseAnchor. GetAllLayerOpts and GetLayerOpt follow
' the path extension dictionary, then option dictionary, then Xrecord, to rebuild LayerOpt
' objects. The public SaveLayerOpt locks the document or takes a given database, then delegates to
' the private overload, which replaces the record in one transaction. GetAllObjectOpts scans a
' block table record the same way and can filter by the active long transaction's workset and by
' rule validity.
Imports System.Security.Cryptography
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common.Models
Imports GarbeRen.Logging

Partial Public Module DwgTools

#Region "Options - Layers"
  ''' <summary>
  ''' Walks every layer in the working database and builds a LayerOpt only for layers whose
  ''' extension dictionary holds the option sub-dictionary, so the list is empty when no layer
  ''' carries options.
  ''' </summary>
  Public Function GetAllLayerOpts() As List(Of LayerOpt)
    LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetAllLayerOpts)} START")

    Dim layerOpts As New List(Of LayerOpt)
    Dim lto As LayerOpt
    Dim ltr As LayerTableRecord
    Dim dbObjectDict, dbObjectDict2 As DBDictionary
    Dim xRec As Xrecord
    Dim layerId As ObjectId

    Using t = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
      Dim ltT As LayerTable = CType(t.GetObject(HostApplicationServices.WorkingDatabase.LayerTableId, OpenMode.ForRead), LayerTable)

      For Each layerTableId In ltT
        ltr = CType(t.GetObject(layerTableId, OpenMode.ForRead), LayerTableRecord)
        ' Dependent layers come from external references and are left out of the result.
        If ltr.IsDependent Then
          Continue For
        End If
        Dim eDictId As ObjectId = ltr.ExtensionDictionary

        If eDictId.IsNull = False Then
          dbObjectDict = CType(t.GetObject(ltr.ExtensionDictionary, OpenMode.ForRead), DBDictionary)

          If dbObjectDict.Contains(GarbeRenDefaults.LayerOptDictName) Then

            lto = New LayerOpt

            lto.LayerTableRecord = ltr

            ' layerId is reused, first for the option sub-dictionary and then for the Xrecord
            ' inside it.
            layerId = dbObjectDict.GetAt(GarbeRenDefaults.LayerOptDictName)
            dbObjectDict2 = CType(t.GetObject(layerId, OpenMode.ForRead), DBDictionary)

            layerId = dbObjectDict2.GetAt(GarbeRenDefaults.LayerOptXrecName)

            xRec = CType(t.GetObject(layerId, OpenMode.ForRead), Xrecord)
            ' Index 0 is the rule text; the value comes back as Object and is assigned late-bound.
            lto.Rule = xRec.Data.AsArray().ElementAt(0).Value

            ' Records written by SaveLayerOpt hold at least three values, so a count above 1 is
            ' taken to mean index 2 exists as well.
            If xRec.Data.AsArray.Count > 1 Then
              lto.ElseIfRule = xRec.Data.AsArray().ElementAt(1).Value
              ' Index 2 is either a layer pointer or empty text when no valid else-if layer was
              ' saved; only the ObjectId case is turned into a layer model.
              If TypeOf xRec.Data.AsArray().ElementAt(2).Value Is ObjectId Then
                lto.ElseIfLayer = GetLayerModel(HostApplicationServices.WorkingDatabase, xRec.Data.AsArray().ElementAt(2).Value)
              End If
            End If
            layerOpts.Add(lto)
          End If
        End If
      Next
    End Using

    LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetAllLayerOpts)} END")
    Return layerOpts
  End Function

  ''' <summary>
  ''' Reads the option record of one layer using the layer's own database rather than the working
  ''' database, so it also works for a side database; returns Nothing when there is no extension
  ''' dictionary or no option entry, and unlike GetAllLayerOpts it does not skip dependent layers.
  ''' </summary>
  Public Function GetLayerOpt(ltr As LayerTableRecord) As LayerOpt
    LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetLayerOpt)} START")

    Dim lto As LayerOpt
    Dim dbObjectDict, dbObjectDict2 As DBDictionary
    Dim xRec As Xrecord
    Dim layerId As ObjectId

    Using t = ltr.Database.TransactionManager.StartTransaction()

      Dim eDictId As ObjectId = ltr.ExtensionDictionary

      If eDictId.IsNull = False Then
        dbObjectDict = CType(t.GetObject(ltr.ExtensionDictionary, OpenMode.ForRead), DBDictionary)

        If dbObjectDict.Contains(GarbeRenDefaults.LayerOptDictName) Then

          lto = New LayerOpt

          lto.LayerTableRecord = ltr

          layerId = dbObjectDict.GetAt(GarbeRenDefaults.LayerOptDictName)
          dbObjectDict2 = CType(t.GetObject(layerId, OpenMode.ForRead), DBDictionary)

          layerId = dbObjectDict2.GetAt(GarbeRenDefaults.LayerOptXrecName)

          xRec = CType(t.GetObject(layerId, OpenMode.ForRead), Xrecord)
          lto.Rule = xRec.Data.AsArray().ElementAt(0).Value

          If xRec.Data.AsArray.Count > 1 Then
            lto.ElseIfRule = xRec.Data.AsArray().ElementAt(1).Value
            If TypeOf xRec.Data.AsArray().ElementAt(2).Value Is ObjectId Then
              lto.ElseIfLayer = GetLayerModel(ltr.Database, xRec.Data.AsArray().ElementAt(2).Value)
            End If
          End If
          ' Returning inside the Using disposes the read-only transaction without a commit, and
          ' the END log line is not written on this path.
          Return lto
        End If
      End If
    End Using

    LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetLayerOpt)} END")
    Return Nothing
  End Function

  ''' <summary>
  ''' With no db it locks the document and saves into doc.Database; with a db it writes directly
  ''' without a lock. AutoCAD runtime errors go to a message box, or, when recordLogFile is True,
  ''' back to the caller through errorMsg; other exception types propagate.
  ''' </summary>
  Public Sub SaveLayerOpt(doc As Document, ltr As LayerTableRecord, lo As LayerOpt, Optional db As Database = Nothing, Optional ByRef errorMsg As String = "", Optional recordLogFile As Boolean = False)
    LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SaveLayerOpt)} START")

    Try
      If db Is Nothing Then
        LogService._logger.LogDebug($"{NameOf(SaveLayerOpt)}", New Dictionary(Of String, String) From {
                                                             {NameOf(LayerTableRecord), ltr.Name},
                                                             {NameOf(lo.Rule), lo.Rule},
                                                             {NameOf(lo.ElseIfRule), lo.ElseIfRule}
                                                             })
        Using doc.LockDocument()
          SaveLayerOpt(doc.Database, ltr, lo)
        End Using
      Else
        SaveLayerOpt(db, ltr, lo)
      End If
    Catch ex As Autodesk.AutoCAD.Runtime.Exception
      If recordLogFile = False Then
        MsgBox(ex.Message)
      Else

        errorMsg = ex.Message

      End If
      LogService._logger.LogError($"Error in {NameOf(SaveLayerOpt)}", ex)
    End Try
    LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SaveLayerOpt)} END")

  End Sub

  ''' <summary>
  ''' Replaces the layer's option entry wholesale: it creates the extension dictionary if needed,
  ''' erases any old option sub-dictionary and adds a fresh one holding a single Xrecord; nothing is
  ''' kept unless Commit is reached.
  ''' </summary>
  Private Sub SaveLayerOpt(db As Database, ltr As LayerTableRecord, lo As LayerOpt)
    LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SaveLayerOpt)} START")

    Using t = db.TransactionManager.StartTransaction()

      If ltr.ExtensionDictionary.IsNull Then
        ' Opening the layer for write in this transaction comes before CreateExtensionDictionary,
        ' which needs a writable owner.
        t.GetObject(ltr.ObjectId, OpenMode.ForWrite)
        ltr.CreateExtensionDictionary()
      End If

      Dim dbObjectDict As DBDictionary = CType(t.GetObject(ltr.ExtensionDictionary, OpenMode.ForWrite), DBDictionary)

      If dbObjectDict.Contains(GarbeRenDefaults.LayerOptDictName) Then
        Dim oldLayerOptDictId As ObjectId = dbObjectDict.GetAt(GarbeRenDefaults.LayerOptDictName)
        ' Removing the key before erasing frees the name, so the SetAt below can reuse it.
        dbObjectDict.Remove(oldLayerOptDictId)
        t.GetObject(oldLayerOptDictId, OpenMode.ForWrite).Erase()
      End If

      Dim LayerFltrLkupDict As New DBDictionary
      ' Hard ownership of entries keeps the Xrecord tied to this dictionary.
      LayerFltrLkupDict.TreatElementsAsHard = True
      dbObjectDict.SetAt(GarbeRenDefaults.LayerOptDictName, LayerFltrLkupDict)
      ' SetAt gives the new dictionary its ObjectId, so it must come before the transaction takes
      ' ownership and before the ObjectId is used on the next line.
      t.AddNewlyCreatedDBObject(LayerFltrLkupDict, True)

      t.GetObject(LayerFltrLkupDict.ObjectId, OpenMode.ForWrite)

      Dim LayerFltr As New Xrecord
      ' Example: Rule " A=1 " with an empty ElseIfRule is stored as {"A=1", "", "", False}; with
      ' an else-if rule, index 2 is a layer pointer or empty text.
      Dim values As New ResultBuffer(New TypedValue(CInt(DxfCode.Text), lo.Rule.Trim))
      values.Add(New TypedValue(DxfCode.Text, lo.ElseIfRule.Trim))

      If String.IsNullOrEmpty(lo.ElseIfRule) Then
        values.Add(New TypedValue(DxfCode.Text, ""))
        values.Add(New TypedValue(DxfCode.Bool, False))
      Else
        ' The else-if layer is looked up by name in the target database, so a layer model from
        ' another drawing maps to the layer of the same name here.
        If Not String.IsNullOrEmpty(lo.ElseIfRule) AndAlso lo.ElseIfLayer IsNot Nothing AndAlso GetLayerId(db, lo.ElseIfLayer.Name).IsValid Then
          values.Add(New TypedValue(DxfCode.HardPointerId, GetLayerId(db, lo.ElseIfLayer.Name)))
        Else
          values.Add(New TypedValue(DxfCode.Text, ""))
        End If
      End If

      LayerFltr.Data = values

      LayerFltrLkupDict.SetAt(GarbeRenDefaults.LayerOptXrecName, LayerFltr)
      t.AddNewlyCreatedDBObject(LayerFltr, True)

      t.Commit()
    End Using
    LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SaveLayerOpt)} END")

  End Sub

#End Region

#Region "Options - Objects"

  ''' <summary>
  ''' Collects ObjectOpts from btr, or from model space of the working database by default. A given
  ''' db is the working database only for this call. With no db, entities outside the active long
  ''' transaction's workset are skipped. ErrorsOnly keeps only entities whose rule or else-if rule
  ''' fails validation against the XML from GetGarbeRenXML.
  ''' </summary>
  Public Function GetAllObjectOpts(Optional btr As BlockTableRecord = Nothing, Optional ErrorsOnly As Boolean = False, Optional db As Database = Nothing) As List(Of ObjectOpt)
    LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetAllObjectOpts)} START")

    Dim findError As String = ""
    If ErrorsOnly = True Then
      findError = GarbeRenDefaults.GetGarbeRenXML()
    End If

    Dim worksetId As New ObjectId

    ' When no long transaction is active the returned id is null, so no workset filtering takes
    ' place.
    If db Is Nothing Then worksetId = Autodesk.AutoCAD.ApplicationServices.Core.Application.LongTransactionManager.CurrentLongTransactionFor(Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument)
    Dim prevDb As Database = Nothing

#Region "get all objectOpts from modelSpace"
    Dim objOpts = New List(Of ObjectOpt)
    Dim oo As ObjectOpt
    Try
      ' The previous working database is kept, so the Finally block can restore it even after an
      ' error.
      prevDb = SetWorkingDatabase(db)
      Using t = HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()

        Dim lt As LongTransaction = Nothing

        If worksetId.IsNull = False Then
          lt = CType(t.GetObject(worksetId, OpenMode.ForRead), LongTransaction)
        End If

        If btr Is Nothing Then btr = CType(t.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(HostApplicationServices.WorkingDatabase), OpenMode.ForRead), BlockTableRecord)

        For Each bId As ObjectId In btr
          If lt IsNot Nothing AndAlso Not lt.WorkSetHas(bId, False) Then
            Continue For
          End If
          Dim ent As Entity = t.GetObject(bId, OpenMode.ForRead)
          If ent.IsErased Then
            Continue For
          End If

          Dim dbObjectDict As DBDictionary
          Dim eDictId As ObjectId = ent.ExtensionDictionary

          If eDictId.IsNull = False Then
            dbObjectDict = CType(t.GetObject(ent.ExtensionDictionary, OpenMode.ForRead), DBDictionary)
            Dim dbObjectDict2 As DBDictionary

            If dbObjectDict.Contains(GarbeRenDefaults.ObjectOptDictName) Then
              Dim hasError As Boolean = False

              Dim PolyFltrLkupDictId As ObjectId = dbObjectDict.GetAt(GarbeRenDefaults.ObjectOptDictName)
              dbObjectDict2 = CType(t.GetObject(PolyFltrLkupDictId, OpenMode.ForRead), DBDictionary)

              Dim layerFltrXRecId As ObjectId = dbObjectDict2.GetAt(GarbeRenDefaults.ObjectOptXrecName)
              Dim xRec As Xrecord = CType(t.GetObject(layerFltrXRecId, OpenMode.ForRead), Xrecord)

              oo = New ObjectOpt
              oo.Ent = ent
              oo.Ents.Add(ent)
              oo.Rule = xRec.Data.AsArray.ElementAt(0).Value
              If ErrorsOnly Then
                Dim rule As New OptRule(findError, oo.Rule)
                ' A non-Nothing RulePart from ValidRule is counted as an error in the rule.
                Dim rp As RulePart = rule.ValidRule(findError)
                If rp IsNot Nothing Then
                  hasError = True
                End If
              End If
              If xRec.Data.AsArray.Count > 1 Then
                oo.ElseIfRule = xRec.Data.AsArray.ElementAt(1).Value
                If ErrorsOnly Then
                  Dim rule2 As New OptRule(findError, oo.ElseIfRule)
                  Dim rp As RulePart = rule2.ValidRule(findError)
                  If rp IsNot Nothing Then
                    hasError = True
                  End If
                End If
                If TypeOf xRec.Data.AsArray.ElementAt(2).Value Is ObjectId Then
                  oo.ElseIfLayer = GetLayerModel(HostApplicationServices.WorkingDatabase, xRec.Data.AsArray.ElementAt(2).Value)
                End If
                ' For records saved with an empty else-if rule, this fourth value is the Bool
                ' False written by SaveLayerOpt.
                If xRec.Data.AsArray.Count > 3 Then
                  oo.ReleaseAnchor = xRec.Data.AsArray.ElementAt(3).Value
                End If
              End If

              ' Reduces to: keep every entry when ErrorsOnly is False, otherwise only entries with
              ' a rule error.
              If ErrorsOnly = False OrElse (ErrorsOnly = True AndAlso hasError = True) Then
                objOpts.Add(oo)
              End If
            End If
          End If
        Next

      End Using
    Catch ex As Autodesk.AutoCAD.Runtime.Exception
      ' AutoCAD runtime errors are logged as warnings, and the entries collected before the error
      ' are still returned.
      LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
    Finally
      prevDb = SetWorkingDatabase(prevDb)
    End Try
#End Region

    LogService._logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetAllObjectOpts)} END")
    Return objOpts
  End Function

#End Region

End Module
