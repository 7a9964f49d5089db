' Reads the auto-dimension settings stored in a drawing's named objects dictionary and turns them
' into an AutoDimSettings object for the caller. It also holds module-wide MText color codes that
' other code can read or override through properties. GetAutoDimSettings opens one read-only
' transaction, reads a flag Xrecord first, and that flag decides whether it reads one settings
' Xrecord or a numbered series of group Xrecords. Stored lengths are in inches and are converted
' to display values for the document's project unit. The layer and dim style ObjectIds are
' resolved through GetLayerModel and GetDimStyleModel.
Imports Autodesk.Aec.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports GarbeRen.Acad.Common.Materials
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.UnitUtils
Imports GarbeRen.Logging

Partial Public Module DwgTools
    ''' <summary>
    ''' Inline MText color format codes of the form \C&lt;index&gt;; that are kept as module-level
    ''' state. Any change made through the properties below applies to every later caller in the
    ''' process until SetDefaultAutoCAD_Colors resets it.
    ''' </summary>
    Private generalColor As String = "\C0;"
    Private ruleColor As String = "\C3;"
    Private releaseAnchorColor As String = "\C4;"
    Private preSuffixColor As String = "\C4;"
    Private errorColor As String = "\C1;"
    Private isCopyColor As String = "\C6;"

    ''' <summary>
    ''' Each property below is a plain pass-through to one of the fields above, with no validation,
    ''' so a caller must supply a complete code, including the trailing semicolon.
    ''' </summary>
    Public Property GeneralColorValue() As String
        Get
            Return generalColor
        End Get
        Set(value As String)
            generalColor = value
        End Set
    End Property

    Public Property RuleColorValue() As String
        Get
            Return ruleColor
        End Get
        Set(value As String)
            ruleColor = value
        End Set
    End Property

    Public Property ReleaseAnchorColorValue() As String
        Get
            Return releaseAnchorColor
        End Get
        Set(value As String)
            releaseAnchorColor = value
        End Set
    End Property

    Public Property PreSuffixColorValue() As String
        Get
            Return preSuffixColor
        End Get
        Set(value As String)
            preSuffixColor = value
        End Set
    End Property

    Public Property ErrorColorValue() As String
        Get
            Return errorColor
        End Get
        Set(value As String)
            errorColor = value
        End Set
    End Property

    Public Property IsCopyColorValue() As String
        Get
            Return isCopyColor
        End Get
        Set(value As String)
            isCopyColor = value
        End Set
    End Property

    ''' <summary>
    ''' Restores every color field to the same literals as the field initializers. This undoes any
    ''' overrides that were made through the properties.
    ''' </summary>
    Private Sub SetDefaultAutoCAD_Colors()
        _logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SetDefaultAutoCAD_Colors)} START")

        generalColor = "\C0;"
        ruleColor = "\C3;"
        releaseAnchorColor = "\C4;"
        preSuffixColor = "\C4;"
        errorColor = "\C1;"
        isCopyColor = "\C6;"

        _logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(SetDefaultAutoCAD_Colors)} END")
    End Sub


    ''' <summary>
    ''' Always returns an object, even when nothing is stored. Values the drawing does not provide
    ''' keep whatever the AutoDimSettings constructor set. An AutoCAD exception raised anywhere in
    ''' the outer Try shows a message box and returns the object as far as it was filled.
    ''' </summary>
    Public Function GetAutoDimSettings(doc As Document, Optional ForEdit As Boolean = False) As AutoDimSettings
        _logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetAutoDimSettings)} START")

        ' The document is passed in so the settings object is tied to it. Later on, the same
        ' document supplies the project unit for every length conversion.
        Dim autoDimSet As New AutoDimSettings(doc)
        Dim db As Database = doc.Database
        Try
            ' The transaction is only used for reads. It is disposed at End Using without a
            ' Commit, and nothing in the drawing is changed.
            Using trans As Transaction = db.TransactionManager.StartTransaction
                ' The full layer and dim style lists are loaded only when the caller is going to
                ' edit, so a read-only call does not enumerate both tables.
                If ForEdit Then
                    autoDimSet.Layers = New ObjectModel.ObservableCollection(Of LayerModel)(GetLayers(db, False))
                    autoDimSet.DimStyles = New ObjectModel.ObservableCollection(Of DimStyleModel)(GetDimStyles(db, False))
                End If
                ' In spite of its name, layerDict holds the drawing's root named objects
                ' dictionary. The settings sub-dictionary is looked up under it.
                Dim layerDict As DBDictionary = CType(trans.GetObject(db.NamedObjectsDictionaryId, OpenMode.ForRead),
                    DBDictionary)

                ' A drawing that was never configured has no settings sub-dictionary. In that case
                ' every block below is skipped and the constructor defaults are returned.
                If layerDict.Contains(GarbeRenDefaults.AutoDimSettingsDictName) Then

                    Dim autoDimSettingsDictId As ObjectId =
                            layerDict.GetAt(GarbeRenDefaults.AutoDimSettingsDictName)
                    Dim autoDimSettingsDict As DBDictionary = CType(trans.GetObject(autoDimSettingsDictId,
                                                                                    OpenMode.ForRead), DBDictionary)

                    ' This inner handler keeps a damaged or short flag Xrecord from aborting the
                    ' whole read. In that case it falls back to the same defaults used when the
                    ' flag Xrecord is missing.
                    Try
                        If autoDimSettingsDict.Contains(GarbeRenDefaults.AutoDimSettingUseGroupXrecName) Then
                            Dim xrecId As ObjectId = autoDimSettingsDict.GetAt(GarbeRenDefaults _
                                                        .AutoDimSettingUseGroupXrecName)
                            Dim autoDimSettingUseGroupXrec As Xrecord = CType(trans.GetObject(xrecId,
                                    OpenMode.ForRead), Xrecord)
                            ' The flag Xrecord holds two values in order: element 0 is UseAutoDims
                            ' and element 1 is UseGroupAutoDim.
                            autoDimSet.UseAutoDims =
                                CType(autoDimSettingUseGroupXrec.Data.AsArray.ElementAt(0).Value, Boolean)
                            autoDimSet.UseGroupAutoDim =
                                CType(autoDimSettingUseGroupXrec.Data.AsArray.ElementAt(1).Value, Boolean)
                        Else
                            ' These defaults mean auto dimensions are on and the single-settings
                            ' layout is used when the flag Xrecord is absent.
                            autoDimSet.UseAutoDims = True
                            autoDimSet.UseGroupAutoDim = False

                        End If
                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                        ' These are the same defaults as the missing-record case, so the
                        ' group/single choice below is still well defined.
                        autoDimSet.UseAutoDims = True
                        autoDimSet.UseGroupAutoDim = False
                        _logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
                    End Try

                    ' The group flag picks the storage layout. With the flag set, there is a list
                    ' of Xrecords named by the base name plus a number. With it cleared, there is
                    ' one Xrecord under the bare base name.
                    If autoDimSet.UseGroupAutoDim Then
                        autoDimSet.ListGroupAutoDimension = New ObjectModel.ObservableCollection(Of GroupAutoDimension)
                        ' The loop starts at 1 and stops at Count - 1, so it assumes one
                        ' dictionary entry is not a group record, namely the flag Xrecord. For
                        ' example, a dictionary with 4 entries reads the base name suffixed with
                        ' 1, 2 and 3. Each number in that range must exist, or GetAt raises an
                        ' exception that the outer handler catches.
                        For initialIndex As Integer = 1 To autoDimSettingsDict.Count - 1
                            Dim autoDimGroup As New GroupAutoDimension()
                            ' The suffix is appended with string concatenation, so index 2 looks
                            ' up the base name followed directly by "2", with no separator.
                            Dim xrecId As ObjectId = autoDimSettingsDict.GetAt(GarbeRenDefaults.AutoDimSettingsXrecName _
                                                                               & initialIndex)
                            Dim autoDimSettingXrec As Xrecord = CType(trans.GetObject(xrecId, OpenMode.ForRead), Xrecord)

                            ' A group Xrecord uses the same element layout as the single record,
                            ' from element 0 to element 9. It then adds element 10, the group
                            ' name, and element 11, the level name.
                            autoDimGroup.SelLayer = GetLayerModel(db, CType(autoDimSettingXrec.Data.AsArray.ElementAt(0).Value, ObjectId))
                            autoDimGroup.SelStyle = GetDimStyleModel(db, CType(autoDimSettingXrec.Data.AsArray.ElementAt(1).Value, ObjectId))
                            ' Elements 2 to 9 are doubles stored in inches, in this order: front,
                            ' back, left and right offsets, then front, back, left and right
                            ' spacings. Each one is converted for the project unit and for the
                            ' target field's own UnitType, so the stored form does not depend on
                            ' the units.
                            autoDimGroup.FrontOffset.UserInputValue = ConverterUnitUtils.FromInchesToDisplayValue(CType(autoDimSettingXrec.Data.AsArray.ElementAt(2).Value, Double), ConverterUnitUtils.GetProjectUnit(doc), autoDimGroup.FrontOffset.UnitType)
                            autoDimGroup.BackOffset.UserInputValue = ConverterUnitUtils.FromInchesToDisplayValue(CType(autoDimSettingXrec.Data.AsArray.ElementAt(3).Value, Double), ConverterUnitUtils.GetProjectUnit(doc), autoDimGroup.BackOffset.UnitType)
                            autoDimGroup.LeftOffset.UserInputValue = ConverterUnitUtils.FromInchesToDisplayValue(CType(autoDimSettingXrec.Data.AsArray.ElementAt(4).Value, Double), ConverterUnitUtils.GetProjectUnit(doc), autoDimGroup.LeftOffset.UnitType)
                            autoDimGroup.RightOffset.UserInputValue = ConverterUnitUtils.FromInchesToDisplayValue(CType(autoDimSettingXrec.Data.AsArray.ElementAt(5).Value, Double), ConverterUnitUtils.GetProjectUnit(doc), autoDimGroup.RightOffset.UnitType)
                            autoDimGroup.FrontSpacing.UserInputValue = ConverterUnitUtils.FromInchesToDisplayValue(CType(autoDimSettingXrec.Data.AsArray.ElementAt(6).Value, Double), ConverterUnitUtils.GetProjectUnit(doc), autoDimGroup.FrontSpacing.UnitType)
                            autoDimGroup.BackSpacing.UserInputValue = ConverterUnitUtils.FromInchesToDisplayValue(CType(autoDimSettingXrec.Data.AsArray.ElementAt(7).Value, Double), ConverterUnitUtils.GetProjectUnit(doc), autoDimGroup.BackSpacing.UnitType)
                            autoDimGroup.LeftSpacing.UserInputValue = ConverterUnitUtils.FromInchesToDisplayValue(CType(autoDimSettingXrec.Data.AsArray.ElementAt(8).Value, Double), ConverterUnitUtils.GetProjectUnit(doc), autoDimGroup.LeftSpacing.UnitType)
                            autoDimGroup.RightSpacing.UserInputValue = ConverterUnitUtils.FromInchesToDisplayValue(CType(autoDimSettingXrec.Data.AsArray.ElementAt(9).Value, Double), ConverterUnitUtils.GetProjectUnit(doc), autoDimGroup.RightSpacing.UnitType)
                            ' The group name is stored as a plain string. The level is restored
                            ' only by its Name on the existing SelLevel object, which is not
                            ' replaced.
                            autoDimGroup.SelGroup = CType(autoDimSettingXrec.Data.AsArray.ElementAt(10).Value, String)
                            autoDimGroup.SelLevel.Name = CType(autoDimSettingXrec.Data.AsArray.ElementAt(11).Value, String)
                            ' The structured debug entry logs the resolved names and the converted
                            ' display values, not the raw inch values.
                            _logger.LogDebug($"{NameOf(GetAutoDimSettings)}", New Dictionary(Of String, String) From {
                                {"AutoDimLayer", autoDimGroup.SelLayer.Name},
                                {"DimStyle", autoDimGroup.SelStyle.Name},
                                {"FrontOffset", autoDimGroup.FrontOffset.UserInputValue},
                                {"BackOffset", autoDimGroup.BackOffset.UserInputValue},
                                {"LeftOffset", autoDimGroup.LeftOffset.UserInputValue},
                                {"RightOffset", autoDimGroup.RightOffset.UserInputValue},
                                {"FrontSpacing", autoDimGroup.FrontSpacing.UserInputValue},
                                {"BackSpacing", autoDimGroup.BackSpacing.UserInputValue},
                                {"LeftSpacing", autoDimGroup.LeftSpacing.UserInputValue},
                                {"RightSpacing", autoDimGroup.RightSpacing.UserInputValue}
                            })
                            autoDimSet.ListGroupAutoDimension.Add(autoDimGroup)
                        Next
                    Else
                        ' The single layout reads exactly one Xrecord under the unnumbered base
                        ' name. Elements 0 to 9 have the same meaning and order as in the group
                        ' records above.
                        Dim autoDimSettingXrecId As ObjectId = autoDimSettingsDict.GetAt(GarbeRenDefaults.AutoDimSettingsXrecName)
                        Dim autoDimSettingXrec As Xrecord = CType(trans.GetObject(autoDimSettingXrecId, OpenMode.ForRead), Xrecord)

                        ' Elements 0 and 1 are stored as ObjectIds rather than names. They are
                        ' turned back into models against the current database.
                        autoDimSet.AutoDimLayer = GetLayerModel(db, CType(autoDimSettingXrec.Data.AsArray.ElementAt(0).Value, ObjectId))
                        autoDimSet.DimStyle = GetDimStyleModel(db, CType(autoDimSettingXrec.Data.AsArray.ElementAt(1).Value, ObjectId))
                        ' The conversion works the same way as in the group branch. The project
                        ' unit is queried again for each field, so all eight values use the unit
                        ' that is current at read time.
                        autoDimSet.FrontOffset.UserInputValue = ConverterUnitUtils.FromInchesToDisplayValue(CType(autoDimSettingXrec.Data.AsArray.ElementAt(2).Value, Double), ConverterUnitUtils.GetProjectUnit(doc), autoDimSet.FrontOffset.UnitType)
                        autoDimSet.BackOffset.UserInputValue = ConverterUnitUtils.FromInchesToDisplayValue(CType(autoDimSettingXrec.Data.AsArray.ElementAt(3).Value, Double), ConverterUnitUtils.GetProjectUnit(doc), autoDimSet.BackOffset.UnitType)
                        autoDimSet.LeftOffset.UserInputValue = ConverterUnitUtils.FromInchesToDisplayValue(CType(autoDimSettingXrec.Data.AsArray.ElementAt(4).Value, Double), ConverterUnitUtils.GetProjectUnit(doc), autoDimSet.LeftOffset.UnitType)
                        autoDimSet.RightOffset.UserInputValue = ConverterUnitUtils.FromInchesToDisplayValue(CType(autoDimSettingXrec.Data.AsArray.ElementAt(5).Value, Double), ConverterUnitUtils.GetProjectUnit(doc), autoDimSet.RightOffset.UnitType)
                        autoDimSet.FrontSpacing.UserInputValue = ConverterUnitUtils.FromInchesToDisplayValue(CType(autoDimSettingXrec.Data.AsArray.ElementAt(6).Value, Double), ConverterUnitUtils.GetProjectUnit(doc), autoDimSet.FrontSpacing.UnitType)
                        autoDimSet.BackSpacing.UserInputValue = ConverterUnitUtils.FromInchesToDisplayValue(CType(autoDimSettingXrec.Data.AsArray.ElementAt(7).Value, Double), ConverterUnitUtils.GetProjectUnit(doc), autoDimSet.BackSpacing.UnitType)
                        autoDimSet.LeftSpacing.UserInputValue = ConverterUnitUtils.FromInchesToDisplayValue(CType(autoDimSettingXrec.Data.AsArray.ElementAt(8).Value, Double), ConverterUnitUtils.GetProjectUnit(doc), autoDimSet.LeftSpacing.UnitType)
                        autoDimSet.RightSpacing.UserInputValue = ConverterUnitUtils.FromInchesToDisplayValue(CType(autoDimSettingXrec.Data.AsArray.ElementAt(9).Value, Double), ConverterUnitUtils.GetProjectUnit(doc), autoDimSet.RightSpacing.UnitType)

                        _logger.LogDebug($"{NameOf(GetAutoDimSettings)}", New Dictionary(Of String, String) From {
                                {"AutoDimLayer", autoDimSet.AutoDimLayer.Name},
                                {"DimStyle", autoDimSet.DimStyle.Name},
                                {"FrontOffset", autoDimSet.FrontOffset.UserInputValue},
                                {"BackOffset", autoDimSet.BackOffset.UserInputValue},
                                {"LeftOffset", autoDimSet.LeftOffset.UserInputValue},
                                {"RightOffset", autoDimSet.RightOffset.UserInputValue},
                                {"FrontSpacing", autoDimSet.FrontSpacing.UserInputValue},
                                {"BackSpacing", autoDimSet.BackSpacing.UserInputValue},
                                {"LeftSpacing", autoDimSet.LeftSpacing.UserInputValue},
                                {"RightSpacing", autoDimSet.RightSpacing.UserInputValue}
                                             })
                    End If
                End If
            End Using
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ' The message box shows the AutoCAD error to the user before it is logged. Execution
            ' then falls through to return the partially filled settings.
            MsgBox(ex.Message)
            _logger.LogError($"Error in {NameOf(GetAutoDimSettings)}", ex)
        End Try
        _logger.LogInformation($"{NameOf(DwgTools)}.{NameOf(GetAutoDimSettings)} END")

        ' The returned object reflects the drawing's stored state at read time. If the caller
        ' edits it, nothing is written back to the drawing by this method.
        Return autoDimSet
    End Function

End Module
