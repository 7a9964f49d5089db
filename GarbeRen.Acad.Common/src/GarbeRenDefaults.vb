' Holds the shared names, colors and keys the add-in uses for blocks, layers, palettes, named
' dictionaries and profile settings. It also has helpers that locate garberen.xml beside the
' current project file and that read and write string settings in the current AutoCAD user
' profile. Const members are fixed at compile time. The many Public fields can be reassigned at
' run time, and every reader then sees the new value. The remote-server names match the section
' and property parameters of SaveAcadSetting and GetAcadSetting, and AutoCAD_Colors holds inline
' MText color codes.
Imports Autodesk.Aec.Project
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports GarbeRen.Logging

''' <summary>
''' As a Module, its members can be used by bare name wherever the namespace is in scope, though
''' AutoDimBlocks qualifies them as GarbeRenDefaults.AutoDim_Wall_F and so on.
''' </summary>
Public Module GarbeRenDefaults


#Region "#### Links ####"
    Public Const EmailSupport As String = "GARBEREN.SUPPORT@VENDOR.EXAMPLE"

    Public Const ResourcesLink As String = "https://www.vendor.example/"
    Public Const ReleaseNotesLink As String = "https://help.vendor-docs.example/garberenaca/release-notes/"
    Public Const DownloadsLink As String = "https://help.vendor-docs.example/garberenaca/downloads/"
    Public Const VideosLink As String = "https://help.vendor-docs.example/garberenaca/videos/"
    Public Const TrainingLink As String = ""
    Public Const DocumentationLink As String = "https://help.vendor-docs.example/garberenaca/doc/"
    Public Const MarketplaceLink As String = "https://help.vendor-docs.example/marketplace/"
    Public Const BuilderSoftwareLink As String = "https://www.vendor.example/solutions/software/builders"
    Public Const OutdoorLivingSoftwareLink As String = "https://www.vendor.example/solutions/outdoor-living"
    Public Const ComponentManufacturerSoftwareLink As String = "https://www.vendor.example/products/connectors/ics"
    Public Const LBMSoftwareLink As String = "https://www.vendor.example/solutions/software/lbm"
    Public Const SpecificationSoftwareLink As String = "https://www.vendor.example/softwareandwebapplications/category"

    ''' <summary>
    ''' Unlike the fields further down, these Const values can be used wherever a constant
    ''' expression is required.
    ''' </summary>
    Public Const SourceFileDictName As String = "GARBEREN_SOURCEDRAWING"
    Public Const SourceFileXrecName As String = "Drawing"
    Public Const SourceObjectHandleDictName = "GARBEREN_SOURCEOBJECT"
    Public Const SourceObjectHandleXrecName = "Handle Value"
    Public Const LogFolderName As String = "GARBEREN.LOGS"
#End Region

#Region "#### Custom Application Id ####"
    ''' <summary>
    ''' A plain String field, so its text can be replaced at run time. Nothing in this module reads
    ''' or interprets its digits.
    ''' </summary>
    Public GarbeRenAppId As String = "5575931361731328941"
#End Region

#Region "#### Palette Set Names ####"
    ''' <summary>
    ''' Module-level fields declared without an As clause are typed Object, because type inference
    ''' applies only to local variables. Reads of these fields return Object.
    ''' </summary>
    Public OptionsPaletteName = "OPTIONS PALETTE"
    Public QuickSheetsPaletteName = "QUICK SHEETS"
    Public AutoDimBlocksPaletteName = "AUTO DIM BLOCKS"

    Public ServerPaletteName = "GARBEREN REMOTE"
#End Region

#Region "#### DWG Block Names ####"
    ''' <summary>
    ''' The datum block name has the same text as OptionDatumLayerName. Blocks and layers live in
    ''' separate symbol tables of a drawing, so the shared text does not collide.
    ''' </summary>
    Public DatumBlockName As String = "tortetor-OptionDatum"

    ''' <summary>
    ''' The AutoDimBlocks constructor looks up each of the twelve AutoDim names and creates it when
    ''' missing. It stores the ids in fields with matching suffixes, with the Opg names feeding its
    ''' Opening fields.
    ''' </summary>
    Public AutoDim_Wall_F As String = "AutoDim_Wall_F"
    Public AutoDim_Wall_B As String = "AutoDim_Wall_B"
    Public AutoDim_Wall_L As String = "AutoDim_Wall_L"
    Public AutoDim_Wall_R As String = "AutoDim_Wall_R"

    Public AutoDim_Wall_FL As String = "AutoDim_Wall_FL"
    Public AutoDim_Wall_FR As String = "AutoDim_Wall_FR"
    Public AutoDim_Wall_BL As String = "AutoDim_Wall_BL"
    Public AutoDim_Wall_BR As String = "AutoDim_Wall_BR"

    Public AutoDim_Opg_F As String = "AutoDim_Opg_F"
    Public AutoDim_Opg_B As String = "AutoDim_Opg_B"
    Public AutoDim_Opg_L As String = "AutoDim_Opg_L"
    Public AutoDim_Opg_R As String = "AutoDim_Opg_R"
#End Region

#Region "#### Layer Names ####"
    ''' <summary>
    ''' Each layer name here has a color of the same stem in the Layer Colors region, for example
    ''' PolyOptLayerName with PolyOptLayerColor.
    ''' </summary>
    Public PolyOptLayerName As String = "tortetor-PolyOption"
    '   Start
    Public OptionDatumLayerName As String = "tortetor-OptionDatum"
    Public OptionLabelLayerName As String = "tortetor-OptionLabel"
    Public OptionTitleLayerName As String = "tortetor-OptionTitle"

#End Region

#Region "#### Other layers ####"
    Public DontMirrorLayerName As String = "tortetor-DontMirror"
    Public ObjectExtentLayerName As String = "tortetor-ObjectExtent"
#End Region

#Region "### Lisp Error ###"
    Public ErrorOptLabelLayerName As String = "tortetor-ErrorOptLabel"
#End Region

    Public TestPreviewPolyLayerName As String = "tortetor-TestPreviewPoly"
    ''' <summary>
    ''' Two linetype names that differ only in their L2R and R2L suffixes.
    ''' </summary>
    Public PolyOptArcLinetypeL2R As String = "TORTETOR_ARROWS_L2R"
    Public PolyOptArcLinetypeR2L As String = "TORTETOR_ARROWS_R2L"

#Region "#### Layer Colors ####"
    ''' <summary>
    ''' Color here is Autodesk.AutoCAD.Colors.Color from the imports, built as an RGB true color
    ''' rather than a color index. Each field is created once when the module initializes, and that
    ''' one instance is shared by all readers.
    ''' </summary>
    Public PolyOptLayerColor As Color = Color.FromRgb(0, 191, 255)

    '   Start
    Public OptionDatumLayerColor As Color = Color.FromRgb(255, 255, 0)
    Public OptionLabelLayerColor As Color = Color.FromRgb(0, 191, 255)
    Public OptionTitleLayerColor As Color = Color.FromRgb(255, 255, 255)
    Public DontMirrorLayerColor As Color = Color.FromRgb(255, 0, 0)
    Public ObjectExtentLayerColor As Color = Color.FromRgb(255, 255, 0)
    Public ErrorOptLabelLayerColor As Color = Color.FromRgb(255, 0, 0)
    Public TestPreviewPolyLayerColor As Color = Color.FromRgb(128, 128, 128)

    'other colors
    Public NeverBoxColor As Color = Color.FromRgb(255, 0, 0)

#End Region

#Region "#### GarbeRen Data Dict Names ####"
    ''' <summary>
    ''' PolyOpt, LocationOpt, TextOpt and PropertyOpt reuse the same "Common" and "Condition"
    ''' xrecord names. Their entries differ only by the dictionary name paired with them.
    ''' </summary>
    Public PolyOptDictName = "GarbeRen_PolyOpt"
    Public PolyOptCommonXrecName = "Common"
    Public PolyOptConditionXrecName = "Condition"

    Public ObjectOptDictName = "GarbeRen_ObjectOpt"
    Public ObjectOptXrecName = "ObjectOpt"

    Public LayerOptDictName = "GarbeRen_LayerOpt"
    Public LayerOptXrecName = "LayerOpt"

    Public DontMirrorDictName = "GarbeRen_DontMirror"

    Public AutoDimSettingsDictName = "GARBEREN_AUTODIMS"
    Public AutoDimSettingsXrecName = "Settings"
    Public AutoDimSettingUseGroupXrecName = "UseGroupDim"

    Public AutoDimBlockDictName = "GarbeRen_AutoDimBlock"
    Public AutoDimBlockXrecName = "AutoDimBlock"

    Public GroupDimLineDictName = "GarbeRen_GroupDimLine"
    Public GroupDimLineXrecName = "GroupDimLine"

    Public LocationOptDictName = "GarbeRen_LocationOpt"
    Public LocationOptCommonXrecName = "Common"
    Public LocationOptConditionXrecName = "Condition"

    Public TextOptDictName = "GarbeRen_TextOpt"
    Public TextOptCommonXrecName = "Common"
    Public TextOptConditionXrecName = "Condition"

    Public ObjectExtentDictName = "GarbeRen_ObjectExtent"

    Public PropertyOptDictName = "GarbeRen_PropertyOpt"
    Public PropertyOptCommonXrecName = "Common"
    Public PropertyOptConditionXrecName = "Condition"


#End Region

#Region "#### Run Time Data Dict Names ####"
    Public SolveBlockDictName = "GarbeRen_SolveBlock"

    Public PolyOptionLabelDictName = "GarbeRen_PolyOptionLabel"
    Public PolyOptionTitleDictName = "GarbeRen_PolyOptionTitle"
    Public ObjectOptionLabelDictName = "GarbeRen_ObjectOptionLabel"
    Public LocationOptionLabelDictName = "GarbeRen_LocationOptionLabel"
    Public PropertyOptionLabelDictName = "GarbeRen_PropertyOptionLabel"
    Public TextOptionLabelDictName = "GarbeRen_TextOptionLabel"

    Public RoofLineDictName = "GarbeRen_RoofLine"

    Public OldLayerDictName = "GarbeRen_OldLayer"
#End Region


#Region "Remote Server Settings Section"
    ''' <summary>
    ''' These are section and property names for the user-profile store. For example,
    ''' SaveAcadSetting(ServerSectionName, EmailPortSettingName, "25") followed by GetAcadSetting
    ''' with the same two names returns "25".
    ''' </summary>
    Public ServerSectionName As String = "GarbeRen Remote Settings"
    Public DispatchQueueFolderSettingName As String = "DispatchQueueFolder"
    Public DefaultProjectSettingName As String = "DefaultProject"
    Public DefaultNotifyEmailAddressSettingName As String = "DefaultNotifyEmailAddress"
    Public DefaultJobLocationSettingName As String = "DefaultJobLocation"
    Public SourceDrawingCleanupSettingName As String = "SourceDrawingCleanup"
    Public GlobalPrioritySettingName As String = "GlobalPriority"

    Public EmailServerNameSettingName As String = "EmailServerName"
    Public EmailPortSettingName As String = "EmailPort"
    Public EmailAddressSettingName As String = "EmailAddress"
    Public EmailPasswordSettingName As String = "EmailPassword"
    Public EmailUseSSLSettingName As String = "EmailUseSSL"

#End Region

    ''' <summary>
    ''' Returns the path of garberen.xml in the folder of the current project file, or Nothing when
    ''' no project is current. The file is not checked for existence. For example, a project file in
    ''' folder X gives X\garberen.xml.
    ''' </summary>
    Public Function GetGarbeRenXML() As String
        LogService._logger.LogInformation($"{NameOf(GarbeRenDefaults)}.{NameOf(GetGarbeRenXML)} START")
        Dim projectManager As ProjectBaseManager = ProjectBaseServices.Service.ProjectManager
        Dim db As Database = HostApplicationServices.WorkingDatabase
        ' If there is a project already...
        If projectManager.HasCurrentProject Then

            ' Open the current project
            Dim liCurrentProject As Autodesk.Aec.Project.Project = projectManager.OpenProject(OpenMode.ForRead, projectManager.CurrentProjectFileName.Path)

            ' The folder comes from the current project file path, read again from the project
            ' service. The file name is appended with a literal backslash.
            Dim liPFI = New IO.FileInfo(ProjectBaseServices.Service.ProjectManager.CurrentProjectFileName.Path)
            Return liPFI.DirectoryName & "\garberen.xml"
        End If
        Return Nothing

    End Function

    ''' <summary>
    ''' Writes one string property into a named subsection of the current AutoCAD user profile.
    ''' CreateSubsection is called on every save, whether or not the section exists yet. The nested
    ''' Using blocks dispose the section and then the profile handle.
    ''' </summary>
    Public Sub SaveAcadSetting(sectName As String, propName As String, propValue As String)
        LogService._logger.LogInformation($"{NameOf(GarbeRenDefaults)}.{NameOf(SaveAcadSetting)} START")
        Using iConfigHost As IConfigurationSection = Core.Application.UserConfigurationManager.OpenCurrentProfile()
            Using iConfigSection As IConfigurationSection = iConfigHost.CreateSubsection(sectName)
                iConfigSection.WriteProperty(propName, propValue)
            End Using
        End Using
        LogService._logger.LogInformation($"{NameOf(GarbeRenDefaults)}.{NameOf(SaveAcadSetting)} END")
    End Sub

    ''' <summary>
    ''' Reads a string property from a named subsection of the current user profile. It returns ""
    ''' when the subsection does not exist, or when the property is absent and ReadProperty falls
    ''' back to the supplied default "". The DirectCast requires the stored value to be a String,
    ''' which holds for values written by SaveAcadSetting.
    ''' </summary>
    Public Function GetAcadSetting(sectName As String, propName As String) As String
        LogService._logger.LogInformation($"{NameOf(GarbeRenDefaults)}.{NameOf(GetAcadSetting)} START")
        Dim propValue As String = ""
        Using iConfigHost As IConfigurationSection = Core.Application.UserConfigurationManager.OpenCurrentProfile()
            ' Checking ContainsSubsection first means a section that was never written is not
            ' opened, and the method goes straight to the "" result.
            If iConfigHost.ContainsSubsection(sectName) Then
                Using iConfigSection As IConfigurationSection = iConfigHost.OpenSubsection(sectName)
                    propValue = DirectCast(iConfigSection.ReadProperty(propName, ""), String)
                End Using
            End If
        End Using
        LogService._logger.LogInformation($"{NameOf(GarbeRenDefaults)}.{NameOf(GetAcadSetting)} END")
        Return propValue
    End Function


    ''' <summary>
    ''' These are MText inline format codes that set the color index, 0 to 7, of the text that
    ''' follows them. For example, Red &amp; "text" shows that text in index 1.
    ''' </summary>
    Public Structure AutoCAD_Colors
        Public Const Black As String = "\C0;"
        Public Const Red As String = "\C1;"
        Public Const Yellow As String = "\C2;"
        Public Const Green As String = "\C3;"
        Public Const Cyan As String = "\C4;"
        Public Const Blue As String = "\C5;"
        Public Const Magenta As String = "\C6;"
        Public Const White As String = "\C7;"
    End Structure

End Module
