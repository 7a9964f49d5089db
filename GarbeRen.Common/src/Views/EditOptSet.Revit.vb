Imports GarbeRen.Common.Models

Namespace Views

    Partial Public Class EditOptSet

        ''' <summary>
        ''' When set, decides whether the code typed is already taken, in place of the lookup in the
        ''' option sets of garberen.xml; the Revit add-in's QC option sets are kept elsewhere.
        ''' </summary>
        Public Property DuplicateCodeCheck As Func(Of OptSet, Boolean)

    End Class

End Namespace
