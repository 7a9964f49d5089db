' Lets a user edit property options stored on drawing entities. The selection is trimmed to
' entities that have properties, then grouped by matching option, and one group is loaded into the
' EditPropertyOpt model, either directly or through a modal choice window. Conditions are then
' re-bound to the option's current property objects, values that differ between entities are
' flagged, and saving writes or removes the option on every entity and redraws the labels. The
' class keeps no fields, so the entity list and view model passed in carry all state from one call
' to the next.
Imports System.Collections.ObjectModel
Imports Autodesk.Aec.Project
Imports Autodesk.Aec.Project.Geometry
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports GarbeRen.Acad.Common
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.Views
Imports GarbeRen.Logging
Public Class tortetorPropertyOptionCommand

    Public Function IsCommandAvailable() As Boolean

        LogService._logger.LogDebug($"{NameOf(tortetorPropertyOptionCommand)}.{NameOf(IsCommandAvailable)}")
        Return MyPlugin.commandStatus.IsCommandAvailable(CommandInActive.None, False)

    End Function

    Public Function HasCurrentProject() As Boolean

        LogService._logger.LogDebug($"{NameOf(tortetorPropertyOptionCommand)}.{NameOf(HasCurrentProject)}")

        ' Shows its own warning box before returning False, so callers only need to stop.
        If Not Autodesk.Aec.Project.ProjectBaseServices.Service.ProjectManager.HasCurrentProject Then

            System.Windows.MessageBox.Show("Please open a project.", "No active project.", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation)
            Return False

        End If

        Return True

    End Function

    Public Function HasValidEntities(SelEnts As List(Of Entity)) As Boolean

        LogService._logger.LogDebug($"{NameOf(tortetorPropertyOptionCommand)}.{NameOf(HasValidEntities)}")
        ' Both Nothing and an empty list give False, which guards the SelEnts(0) read in
        ' HandleSingleEntity.
        Return (SelEnts IsNot Nothing AndAlso SelEnts.Count > 0)

    End Function

    Public Sub FilterEntitiesWithProperties(SelEnts As List(Of Entity))

        LogService._logger.LogDebug($"{NameOf(tortetorPropertyOptionCommand)}.{NameOf(FilterEntitiesWithProperties)}")

        ' Looping over a ToList copy lets Remove shrink the caller's list in place without
        ' breaking the enumeration. For example, three entities where one has no properties leave
        ' two.
        For Each ent In SelEnts.ToList()
            If DwgTools.GetPropListByEntity(ent).Count < 1 Then SelEnts.Remove(ent)
        Next

    End Sub

    ''' <summary>
    ''' Groups the selection by option: each entity's stored option, or a new one with one
    ''' condition, is matched through FindDuplicate against the distinct list. The first entity of a
    ''' group is added along with its option, and later matches only append to that option's Ents.
    ''' For example, A and B with equal options plus a different C give two groups, {A,B} and {C},
    ''' so the selection window opens.
    ''' </summary>
    Public Sub HandleMultipleEntities(SelEnts As List(Of Entity), v As EditPropertyOpt)

        LogService._logger.LogDebug($"{NameOf(tortetorPropertyOptionCommand)}.{NameOf(HandleMultipleEntities)}")

        Dim entOpts As New List(Of PropertyOpt)
        Dim dosOpts As New List(Of PropertyOpt)

        For Each ent As Entity In SelEnts

            Dim entOpt = DwgTools.GetPropertyOpt(ent)

            'No opt found
            If entOpt Is Nothing Then

                entOpt = New PropertyOpt(ent)
                entOpt.Conditions.Add(New PropertyOptCond(entOpt))

            End If

            'Find a duplicate existing opt that matches same condition given DO type
            Dim dupOpt = entOpt.FindDuplicate(dosOpts)

            'No duplicate? Add this to Ents collection
            'Else merge both together (add Ent to opt in dosOpts)
            If dupOpt Is Nothing Then

                entOpt.Ents.Add(ent)
                dosOpts.Add(entOpt)

            Else

                dupOpt.Ents.Add(ent)

            End If

            entOpts.Add(entOpt)

        Next

        'No DO found
        If dosOpts.Count < 1 Then Exit Sub

        'Single DO found
        If dosOpts.Count = 1 Then

            ' With exactly one group, that option is edited directly, its labels are drawn and its
            ' entities are highlighted.
            v.PropertyOpt = dosOpts(0)
            DwgTools.RefreshPropertyOptLabels(dosOpts)
            DwgTools.HighlightEnts(v.PropertyOpt.Ents.ToList(), True)

        Else
            'Multiple DO found
            ShowPropertyOptSelection(SelEnts, dosOpts, v)

        End If

    End Sub

    Public Sub ShowPropertyOptSelection(SelEnts As List(Of Entity), DistinctOpts As List(Of PropertyOpt), v As EditPropertyOpt)

        LogService._logger.LogDebug($"{NameOf(tortetorPropertyOptionCommand)}.{NameOf(ShowPropertyOptSelection)}")

        Dim m As New SelPropertyOpt()

        m.PropertyOpts = New ObservableCollection(Of PropertyOpt)(DistinctOpts)
        m.SelEntCount = SelEnts.Count

        ' Sorts by the full entity type name, then by larger groups first. For example, Circle{1},
        ' Line{1} and Line{3} become Circle{1}, Line{3}, Line{1}.
        Dim dosSorted = DistinctOpts _
                            .OrderBy(Function(opt) opt.Ent.GetType.ToString) _
                            .ThenByDescending(Function(opt) opt.Ents.Count) _
                            .ToList

        m.PropertyOpts = New ObservableCollection(Of PropertyOpt)(dosSorted)

        ' ShowModalWindow returns a nullable Boolean, so only an explicit True counts as a choice.
        ' False or Nothing takes the cancel path, and v.PropertyOpt is left as it was.
        Dim dr = Application.ShowModalWindow(m) 'Setting Current User Selection

        If dr = True Then

            'User Selected
            v.PropertyOpt = m.SelPropertyOpt

        Else

            'User Cancel
            DwgTools.DeleteOptionLabels(CStr(GarbeRenDefaults.PropertyOptionLabelDictName))
            DwgTools.HighlightEnts(m.SelPropertyOpt.Ents.ToList, False)
            ' Regen redraws the active document so the deleted labels and the removed highlight
            ' disappear from the screen.
            Application.DocumentManager.MdiActiveDocument.Editor.Regen()

        End If

    End Sub

    ''' <summary>
    ''' Only the first entity is used, so the list must not be empty. The entity is added to Ents
    ''' whether the option was loaded or newly built, while the highlight covers the whole list.
    ''' </summary>
    Public Sub HandleSingleEntity(SelEnts As List(Of Entity), v As EditPropertyOpt)

        LogService._logger.LogDebug($"{NameOf(tortetorPropertyOptionCommand)}.{NameOf(HandleSingleEntity)}")

        Dim e As Entity = SelEnts(0)
        Dim entOpt = DwgTools.GetPropertyOpt(e)

        'No opt found, create a new one
        If entOpt Is Nothing Then

            v.PropertyOpt = New PropertyOpt(e)
            v.PropertyOpt.Conditions.Add(New PropertyOptCond(v.PropertyOpt))

        Else

            v.PropertyOpt = entOpt

        End If

        v.PropertyOpt.Ents.Add(e)

        'Set Labels
        Dim dos As New List(Of PropertyOpt) From {v.PropertyOpt}
        DwgTools.RefreshPropertyOptLabels(dos)

        'Highlight selected entities
        DwgTools.HighlightEnts(SelEnts, True)

    End Sub

    ''' <summary>
    ''' Flags values that differ across the option's entities. For example, widths "10" and "12"
    ''' with a shown value of "10" become "10 *VARIES*".
    ''' </summary>
    Public Sub MarkVariesProperties(v As EditPropertyOpt)

        LogService._logger.LogDebug($"{NameOf(tortetorPropertyOptionCommand)}.{NameOf(MarkVariesProperties)}")

        For Each p In v.PropertyOpt.Properties

            If IsPropertyVaried(p, v.PropertyOpt.Ents) Then p.Value = p.Value + " *VARIES*"

        Next

    End Sub

    ''' <summary>
    ''' Returns True at the first entity whose same-named property differs. Entities without that
    ''' property are ignored, and an empty ents list gives False.
    ''' </summary>
    Private Function IsPropertyVaried(prop As PropertyModel, ents As IEnumerable(Of Entity)) As Boolean

        LogService._logger.LogDebug($"{NameOf(tortetorPropertyOptionCommand)}.{NameOf(IsPropertyVaried)}")

        Dim propName = prop.Name
        Dim propVal = prop.Value

        For Each e In ents

            Dim propsOpts = DwgTools.GetPropListByEntity(e)
            Dim p = propsOpts.FirstOrDefault(Function(prp) prp.Name = propName)

            If p IsNot Nothing AndAlso p.Value <> propVal Then Return True

        Next

        Return False

    End Function


    ''' <summary>
    ''' Replaces each condition's SelProperty with the same-named instance from the option's
    ''' Properties, so conditions point at the objects the editor shows. A name that is not found
    ''' leaves the condition unchanged.
    ''' </summary>
    Public Sub SetPropertyOptConditions(v As EditPropertyOpt)

        LogService._logger.LogDebug($"{NameOf(tortetorPropertyOptionCommand)}.{NameOf(SetPropertyOptConditions)}")

        v.PropertyOpt.IsLoading = True

        For Each poc In v.PropertyOpt.Conditions

            If IsValidSelProperty(poc) Then

                Dim [property] = FindPropertyByName(v.PropertyOpt.Properties, poc.SelProperty.Name)

                If [property] IsNot Nothing Then

                    poc.SelProperty = [property]

                    ' ObjectId values are re-matched separately, because the stored model must
                    ' become one of the property's allowed models.
                    If poc.SelProperty.IsObjectId AndAlso poc.OptValueAsObjectIdModel IsNot Nothing Then

                        poc.OptValueAsObjectIdModel = FindObjectIdModel(poc)

                    End If

                End If

            End If

        Next

    End Sub

    Private Function IsValidSelProperty(poc As PropertyOptCond) As Boolean

        LogService._logger.LogDebug($"{NameOf(tortetorPropertyOptionCommand)}.{NameOf(IsValidSelProperty)}")
        Return (poc.SelProperty IsNot Nothing AndAlso Not String.IsNullOrEmpty(poc.SelProperty.Name))

    End Function

    Private Function FindPropertyByName(props As IEnumerable(Of PropertyModel), name As String) As PropertyModel

        LogService._logger.LogDebug($"{NameOf(tortetorPropertyOptionCommand)}.{NameOf(FindPropertyByName)}")
        Return props.FirstOrDefault(Function(p) p.Name = name)

    End Function

    ''' <summary>
    ''' Matches by database handle rather than by object. It returns Nothing when no allowed model
    ''' has that handle, and on an AutoCAD runtime exception it keeps the condition's current value.
    ''' </summary>
    Private Function FindObjectIdModel(poc As PropertyOptCond) As ObjectIdModel

        Dim match As ObjectIdModel

        LogService._logger.LogDebug($"{NameOf(tortetorPropertyOptionCommand)}.{NameOf(FindObjectIdModel)}")

        Try
            match = poc.SelProperty.AllowedObjectIdModels.FirstOrDefault(Function(oim) poc.OptValueAsObjectIdModel.ObjectId.Handle = oim.ObjectId.Handle) ' Find Match by Handle
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            match = poc.OptValueAsObjectIdModel

        End Try

        Return match

    End Function

    ''' <summary>
    ''' An option with no conditions removes the option dictionary from each entity; otherwise the
    ''' option is saved on each entity. Ents must contain at least one entity because of the index 0
    ''' read below.
    ''' </summary>
    Public Sub SavePropertyOptions(v As EditPropertyOpt)

        LogService._logger.LogDebug($"{NameOf(tortetorPropertyOptionCommand)}.{NameOf(SavePropertyOptions)}")

        For Each ent In v.PropertyOpt.Ents
            If v.PropertyOpt.Conditions.Count < 1 Then

                'Remove all opts
                DwgTools.RemoveExtDict(ent, CStr(GarbeRenDefaults.PropertyOptDictName))

            Else

                'New or merge opt
                DwgTools.SavePropertyOpt(ent, v.PropertyOpt)

            End If
        Next

        'Save Labels
        Dim propOpts As New List(Of PropertyOpt)
        ' Labels are rebuilt from the option read back from the first entity, with the full entity
        ' list attached. If nothing was stored there, the refresh receives an empty list.
        Dim propOpt = DwgTools.GetPropertyOpt(v.PropertyOpt.Ents(0))

        If propOpt IsNot Nothing Then

            propOpt.Ents = v.PropertyOpt.Ents
            propOpts.Add(propOpt)

        End If

        DwgTools.RefreshPropertyOptLabels(propOpts)

    End Sub

End Class
