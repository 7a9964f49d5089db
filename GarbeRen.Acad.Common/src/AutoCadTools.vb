' Declares shared enumerations and no logic: a set of view directions inside the partial DwgTools
' module, and the dialog mode, option tool type, preview mode, display unit and source drawing
' cleanup kinds nested in the Enums class.
Imports GarbeRen.Acad.Common.HandleException
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common
Imports GarbeRen.Logging
Imports Microsoft.Extensions.Logging

Partial Public Module DwgTools
    Public Enum ViewDirection
        Top
        Bottom
        Front
        Back
        Left
        Right
        SeIso
        SwIso
        NeIso
        NwIso
    End Enum
End Module

Public Class Enums
    ''' <summary>
    ''' Members start at 1 here and in the other Integer-backed enums below, so a field left at its
    ''' default value 0 matches no member.
    ''' </summary>
    Public Enum DialogMode As Integer
        Add = 1
        Edit = 2
    End Enum

    Public Enum OptionToolType As Integer
        ObjectOption = 1
        PropertyOption = 2
        TextOption = 3
        LocationOption = 4
        PolyOption = 5
        LayerOption = 6
        FileOption = 7
        SolveRoutinesOption = 8
        LotJobOption = 9
    End Enum

    Public Enum PreviewMode As Integer
        PreviewAll = 1
        PreviewPartial = 2
    End Enum

    ''' <summary>
    ''' No explicit values, so IMPERIAL is 0 and is what an unset field holds.
    ''' </summary>
    Public Enum DisplayUnit
        IMPERIAL
        METRIC
    End Enum

    Public Enum SourceDrawingCleanup As Integer
        Ignore = 1
        Zip = 2
        Delete = 3
    End Enum
End Class
