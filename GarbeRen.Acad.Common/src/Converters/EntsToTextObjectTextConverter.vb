' Produces the one text shared by a selection of text entities for display. The first entity's
' text is the reference, and each entity is compared against it. Any difference returns
' "*VARIES*". DBText, MText and MLeader supply their text. Every other entity type counts as empty
' text, so a mix of text and non-text entities varies.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Windows.Data
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Converters
    Public Class EntsToTextObjectTextConverter
        Implements IValueConverter
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If value IsNot Nothing Then
                ' Anything but an ObservableCollection(Of Entity) holding at least one item gives
                ' an empty string, because ents(0) is read next.
                Dim coll As ObservableCollection(Of Entity) = TryCast(value, ObservableCollection(Of Entity))
                If coll Is Nothing OrElse coll.Count = 0 Then
                    Return ""
                End If
                Dim ents As List(Of Entity) = coll.ToList
                Dim ent As Entity = ents(0)

                ' DBText supplies TextString, MText supplies Contents, and MLeader supplies the
                ' Contents of its MText.
                Dim eText As String = ""

                If TypeOf ent Is DBText Then
                    eText = DirectCast(ent, DBText).TextString
                ElseIf TypeOf ent Is MText Then
                    eText = DirectCast(ent, MText).Contents
                ElseIf TypeOf ent Is MLeader Then
                    eText = DirectCast(ent, MLeader).MText.Contents
                Else
                    eText = ""
                End If

                ' The loop includes the first entity, which matches itself. For example, texts
                ' "A", "A", "B" return "*VARIES*" at the third entity, while "A", "A" return "A".
                For Each es As Entity In ents
                    Dim esText As String = ""

                    If TypeOf es Is DBText Then
                        esText = DirectCast(es, DBText).TextString
                    ElseIf TypeOf es Is MText Then
                        esText = DirectCast(es, MText).Contents
                    ElseIf TypeOf es Is MLeader Then
                        esText = DirectCast(es, MLeader).MText.Contents
                    Else
                        esText = ""
                    End If

                    If esText <> eText Then
                        Return "*VARIES*"
                    End If
                Next
                ' This is reached only when all texts are equal. That includes a selection made up
                ' only of non-text entities, which gives an empty string.
                Return eText
            Else
                ' A Nothing value displays as an empty string.
                Return ""
            End If
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Nothing
        End Function
    End Class
End Namespace
