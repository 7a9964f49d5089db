''' <summary>
''' Folder names and name parts shared by the AutoCAD and Revit sides for solved output.
''' </summary>
Public Module GarbeRenDefaults
    ''' <summary>Folder beside a category's drawings that holds their solved copies.</summary>
    Public Const SolvedCategory As String = "SOLVED"
    ''' <summary>Folder of a project that holds one subfolder per solved option set.</summary>
    Public Const OptionSetsCategory As String = "SOLVED SETS"
    Public Const OptionSetsXrayCategory As String = "SOLVED SETS XRAY"
    Public Const OptionSetsQCCategory As String = "SOLVED SETS QC"
    ''' <summary>Added to a drawing's name (before its extension) for its solved copy.</summary>
    Public Const SolvedExtension As String = "-SOLVED"
    ''' <summary>Put before an option set code for its mirrored solve.</summary>
    Public Const PrefixMirrorOptionSet As String = "M-"
    ''' <summary>Label distances written into the project settings of a new garberen.xml.</summary>
    Public Const CenterLabelMaxObjectExtents As Double = 10
    Public Const GroupLabelsMaxObjectDistance As Double = 10
End Module

''' <summary>
''' The kind of project folder a FileModel comes from (FileModel.FileCat).
''' </summary>
Public Enum FolderType
    ElementLocation = 0
    ConstructLocation = 1
    ViewLocation = 2
    RevitLocation = 3
End Enum
