' Backs a WPF palette control where the user picks which sides of a wall or an opening get
' automatic dimensions, then inserts or swaps the matching dimension blocks in the active AutoCAD
' drawing. Checkbox click handlers keep the side flags in allowed combinations, and RefreshAll
' restores a default when a family has no side set. Group and level choices are read from the
' drawing's auto-dimension settings into GroupsToLevels, which the group selection handler uses to
' refill the level list. Each of the four drawing commands first resolves a target layer from
' those settings and the current group and level. It then loops on user input, using one locked
' document and one transaction per block, until the user cancels. The constructor loads the group
' data, applies the side defaults and makes the control its own DataContext, so the XAML binds
' straight to these dependency properties.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Autodesk.Aec.Project
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.UnitUtils
Imports GarbeRen.Logging


Namespace Views
    ''' <summary>
    ''' Code-behind of the palette view. All state the XAML binds to lives in the dependency
    ''' properties below, and the command properties expose the insert, modify and refresh actions.
    ''' </summary>
    Public Class ucAutoDimBlocks

        Public lspecFile As String

        '======================================================================
        '  Wall Block Coninfiguration Fields
        '======================================================================
        Public Shared ReadOnly WallBlockActiveProperty As DependencyProperty =
            DependencyProperty.Register("WallBlockActive", GetType(Boolean), GetType(ucAutoDimBlocks))
        ''' <summary>
        ''' Set True at the start of a wall insert or modify loop and set back to False after that
        ''' loop exits.
        ''' </summary>
        Public Property WallBlockActive() As Boolean
            Get
                Return GetValue(WallBlockActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(WallBlockActiveProperty, value)
            End Set
        End Property

        '======================================================================
        '  Opening Block Configuration Fields
        '======================================================================
        Public Shared ReadOnly OpeningBlockActiveProperty As DependencyProperty =
            DependencyProperty.Register("OpeningBlockActive", GetType(Boolean), GetType(ucAutoDimBlocks))
        ''' <summary>
        ''' Set True at the start of an opening insert or modify loop and set back to False after
        ''' that loop exits.
        ''' </summary>
        Public Property OpeningBlockActive() As Boolean
            Get
                Return GetValue(OpeningBlockActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(OpeningBlockActiveProperty, value)
            End Set
        End Property

        Public Shared ReadOnly WallFrontProperty As DependencyProperty =
            DependencyProperty.Register("WallFront", GetType(Boolean), GetType(ucAutoDimBlocks))
        ''' <summary>
        ''' The wall side flags are registered without metadata, so each starts False. The click
        ''' handlers make Front and Back exclude each other, and Left and Right likewise. A wall
        ''' block can therefore combine one side from each pair, for example Front with Left.
        ''' </summary>
        Public Property WallFront() As Boolean
            Get
                Return GetValue(WallFrontProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(WallFrontProperty, value)
            End Set
        End Property

        Public Shared ReadOnly WallBackProperty As DependencyProperty =
            DependencyProperty.Register("WallBack", GetType(Boolean), GetType(ucAutoDimBlocks))
        Public Property WallBack() As Boolean
            Get
                Return GetValue(WallBackProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(WallBackProperty, value)
            End Set
        End Property

        Public Shared ReadOnly WallLeftProperty As DependencyProperty =
            DependencyProperty.Register("WallLeft", GetType(Boolean), GetType(ucAutoDimBlocks))
        ''' <summary>
        ''' Left pairs with Front or Back to form a corner variant. WallLeft_Click clears WallRight
        ''' when Left turns on.
        ''' </summary>
        Public Property WallLeft() As Boolean
            Get
                Return GetValue(WallLeftProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(WallLeftProperty, value)
            End Set
        End Property

        Public Shared ReadOnly WallRightProperty As DependencyProperty =
            DependencyProperty.Register("WallRight", GetType(Boolean), GetType(ucAutoDimBlocks))
        Public Property WallRight() As Boolean
            Get
                Return GetValue(WallRightProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(WallRightProperty, value)
            End Set
        End Property

        Public Shared ReadOnly OpeningFrontProperty As DependencyProperty =
            DependencyProperty.Register("OpeningFront", GetType(Boolean), GetType(ucAutoDimBlocks))
        ''' <summary>
        ''' The click handlers keep the opening side flags mutually exclusive. Turning any one on
        ''' clears the other three, so only one opening block variant is meant to be chosen.
        ''' </summary>
        Public Property OpeningFront() As Boolean
            Get
                Return GetValue(OpeningFrontProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(OpeningFrontProperty, value)
            End Set
        End Property

        Public Shared ReadOnly OpeningBackProperty As DependencyProperty =
            DependencyProperty.Register("OpeningBack", GetType(Boolean), GetType(ucAutoDimBlocks))
        Public Property OpeningBack() As Boolean
            Get
                Return GetValue(OpeningBackProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(OpeningBackProperty, value)
            End Set
        End Property

        Public Shared ReadOnly OpeningLeftProperty As DependencyProperty =
            DependencyProperty.Register("OpeningLeft", GetType(Boolean), GetType(ucAutoDimBlocks))
        Public Property OpeningLeft() As Boolean
            Get
                Return GetValue(OpeningLeftProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(OpeningLeftProperty, value)
            End Set
        End Property

        Public Shared ReadOnly OpeningRightProperty As DependencyProperty =
            DependencyProperty.Register("OpeningRight", GetType(Boolean), GetType(ucAutoDimBlocks))
        Public Property OpeningRight() As Boolean
            Get
                Return GetValue(OpeningRightProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(OpeningRightProperty, value)
            End Set
        End Property

        '======================================================================
        '  Group and Level Coninfiguration Fields
        '======================================================================
        Public Shared SelLevelProperty As DependencyProperty =
         DependencyProperty.Register("SelLevel", GetType(ProjectLevel), GetType(ucAutoDimBlocks))
        ''' <summary>
        ''' The level chosen within SelGroup. Together with SelGroup, it picks a GroupAutoDimension
        ''' entry by group name and level Name. That entry decides the layer and the tag saved on
        ''' each block.
        ''' </summary>
        Public Property SelLevel() As ProjectLevel
            Get
                Return GetValue(SelLevelProperty)
            End Get
            Set(ByVal value As ProjectLevel)
                SetValue(SelLevelProperty, value)
            End Set
        End Property

        Public Shared SelGroupProperty As DependencyProperty =
            DependencyProperty.Register("SelGroup", GetType(String), GetType(ucAutoDimBlocks))
        ''' <summary>
        ''' The group name bound to the group selector. When it is Nothing or empty, all four
        ''' commands skip the group-specific layer and the tagging.
        ''' </summary>
        Public Property SelGroup() As String
            Get
                Return GetValue(SelGroupProperty)
            End Get
            Set(ByVal value As String)
                SetValue(SelGroupProperty, value)
            End Set
        End Property

        Public Shared LevelsProperty As DependencyProperty =
        DependencyProperty.Register("Levels", GetType(ObservableCollection(Of ProjectLevel)), GetType(ucAutoDimBlocks))
        ''' <summary>
        ''' Replaced with a new collection, rather than edited in place, each time the group changes
        ''' or the settings are reloaded.
        ''' </summary>
        Public Property Levels() As ObservableCollection(Of ProjectLevel)
            Get
                Return GetValue(LevelsProperty)
            End Get
            Set(ByVal value As ObservableCollection(Of ProjectLevel))
                SetValue(LevelsProperty, value)
            End Set
        End Property

        Public Shared GroupsProperty As DependencyProperty =
            DependencyProperty.Register("Groups", GetType(ObservableCollection(Of String)), GetType(ucAutoDimBlocks))

        ''' <summary>
        ''' Distinct group names from the settings, in the order they are first met.
        ''' </summary>
        Public Property Groups() As ObservableCollection(Of String)
            Get
                Return GetValue(GroupsProperty)
            End Get
            Set(ByVal value As ObservableCollection(Of String))
                SetValue(GroupsProperty, value)
            End Set
        End Property

        Public Shared EnableGroupAutoDimensionProperty As DependencyProperty =
            DependencyProperty.Register("EnableGroupAutoDimension", GetType(Boolean), GetType(ucAutoDimBlocks))
        ''' <summary>
        ''' Mirrors UseGroupAutoDim from the drawing settings. It is forced to False when there is
        ''' no active document.
        ''' </summary>
        Public Property EnableGroupAutoDimension() As Boolean
            Get
                Return GetValue(EnableGroupAutoDimensionProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(EnableGroupAutoDimensionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Maps each group name to the levels listed for it in the settings, in settings order with
        ''' duplicates kept. It is cleared and rebuilt only while group auto-dimensioning is on, so
        ''' when that is off the previous contents remain.
        ''' </summary>
        Private GroupsToLevels As New Dictionary(Of String, List(Of ProjectLevel))

        ''' <summary>
        ''' Keeps each side family from being empty. If all four wall flags are False, WallFront is
        ''' switched on, and OpeningFront likewise for openings. Example: unchecking Front when it
        ''' is the only wall side leaves all four False, so WallFront comes straight back to True.
        ''' This method never clears a flag, so the pair exclusions are kept only by the click
        ''' handlers.
        ''' </summary>
        Public Sub RefreshAll()
            LogService._logger.LogInformation($"{NameOf(ucAutoDimBlocks)}.{NameOf(RefreshAll)} START")

            If WallFront = False AndAlso WallBack = False AndAlso WallLeft = False AndAlso WallRight = False Then
                WallFront = True
            End If

            If OpeningFront = False AndAlso OpeningBack = False AndAlso OpeningLeft = False AndAlso OpeningRight = False Then
                OpeningFront = True
            End If

            LogService._logger.LogInformation($"{NameOf(ucAutoDimBlocks)}.{NameOf(RefreshAll)} END")
        End Sub

        ''' <summary>
        ''' Reads WallFront after the toggle has updated it. Turning Front on clears Back; turning
        ''' it off changes nothing here and leaves RefreshAll to restore a default. Example: with
        ''' Back and Left set, clicking Front gives Front and Left.
        ''' </summary>
        Private Sub WallFront_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            LogService._logger.LogInformation($"{NameOf(ucAutoDimBlocks)}.{NameOf(WallFront_Click)} START")

            If WallFront Then WallBack = False

            RefreshAll()

            LogService._logger.LogInformation($"{NameOf(ucAutoDimBlocks)}.{NameOf(WallFront_Click)} END")
        End Sub

        ''' <summary>
        ''' The mirror of WallFront_Click: turning Back on clears Front, and Left or Right stays as
        ''' it was.
        ''' </summary>
        Private Sub WallBack_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            LogService._logger.LogInformation($"{NameOf(ucAutoDimBlocks)}.{NameOf(WallBack_Click)} START")

            If WallBack Then WallFront = False

            RefreshAll()

            LogService._logger.LogInformation($"{NameOf(ucAutoDimBlocks)}.{NameOf(WallBack_Click)} END")
        End Sub

        ''' <summary>
        ''' Applies the same rule to the Left/Right pair. Front or Back is untouched, so Left can be
        ''' added to an existing Front to reach the corner variant.
        ''' </summary>
        Private Sub WallLeft_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            LogService._logger.LogInformation($"{NameOf(ucAutoDimBlocks)}.{NameOf(WallLeft_Click)} START")

            If WallLeft Then WallRight = False

            RefreshAll()

            LogService._logger.LogInformation($"{NameOf(ucAutoDimBlocks)}.{NameOf(WallLeft_Click)} END")
        End Sub

        ''' <summary>
        ''' Turning Right on clears Left. A Front or Back choice is kept, so Front plus Right
        ''' selects the FR corner block.
        ''' </summary>
        Private Sub WallRight_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            LogService._logger.LogInformation($"{NameOf(ucAutoDimBlocks)}.{NameOf(WallRight_Click)} START")

            If WallRight Then WallLeft = False

            RefreshAll()

            LogService._logger.LogInformation($"{NameOf(ucAutoDimBlocks)}.{NameOf(WallRight_Click)} END")
        End Sub

        ''' <summary>
        ''' Openings take a single side, so turning Front on clears the other three. Turning it off
        ''' with no other side set lets RefreshAll switch Front back on.
        ''' </summary>
        Private Sub OpeningFront_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            LogService._logger.LogInformation($"{NameOf(ucAutoDimBlocks)}.{NameOf(OpeningFront_Click)} START")

            If OpeningFront Then
                OpeningBack = False
                OpeningLeft = False
                OpeningRight = False
            End If

            RefreshAll()

            LogService._logger.LogInformation($"{NameOf(ucAutoDimBlocks)}.{NameOf(OpeningFront_Click)} END")
        End Sub

        ''' <summary>
        ''' Turning Back on clears Front, Left and Right, leaving Back as the only opening side.
        ''' </summary>
        Private Sub OpeningBack_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            LogService._logger.LogInformation($"{NameOf(ucAutoDimBlocks)}.{NameOf(OpeningBack_Click)} START")

            If OpeningBack Then
                OpeningFront = False
                OpeningLeft = False
                OpeningRight = False
            End If

            RefreshAll()

            LogService._logger.LogInformation($"{NameOf(ucAutoDimBlocks)}.{NameOf(OpeningBack_Click)} END")
        End Sub

        ''' <summary>
        ''' Turning Left on clears the other three opening sides.
        ''' </summary>
        Private Sub OpeningLeft_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            LogService._logger.LogInformation($"{NameOf(ucAutoDimBlocks)}.{NameOf(OpeningLeft_Click)} START")

            If OpeningLeft Then
                OpeningFront = False
                OpeningBack = False
                OpeningRight = False
            End If

            RefreshAll()

            LogService._logger.LogInformation($"{NameOf(ucAutoDimBlocks)}.{NameOf(OpeningLeft_Click)} END")
        End Sub

        ''' <summary>
        ''' Turning Right on clears the other three opening sides.
        ''' </summary>
        Private Sub OpeningRight_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
            LogService._logger.LogInformation($"{NameOf(ucAutoDimBlocks)}.{NameOf(OpeningRight_Click)} START")

            If OpeningRight Then
                OpeningFront = False
                OpeningBack = False
                OpeningLeft = False
            End If

            RefreshAll()

            LogService._logger.LogInformation($"{NameOf(ucAutoDimBlocks)}.{NameOf(OpeningRight_Click)} END")
        End Sub

        ''' <summary>
        ''' Reloads the group and level choices from the drawing's settings. Without an active
        ''' document it only disables group mode. Otherwise the enable flag follows UseGroupAutoDim,
        ''' and when that is on the group names, the group-to-level map and a first selection are
        ''' rebuilt. When it is off, Groups, Levels and both selections keep their old values.
        ''' </summary>
        Public Sub SetDataGroupLevelWithinGroupDimension()
            LogService._logger.LogInformation($"{NameOf(ucAutoDimBlocks)}.{NameOf(SetDataGroupLevelWithinGroupDimension)} START")

            Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            If doc Is Nothing Then
                EnableGroupAutoDimension = False
                Exit Sub
            End If

            Dim autoDimSettings As AutoDimSettings = DwgTools.GetAutoDimSettings(doc, True)
            EnableGroupAutoDimension = autoDimSettings.UseGroupAutoDim

            If autoDimSettings.UseGroupAutoDim Then
                ' Distinct keeps the first occurrence of each name, so a group listed under three
                ' levels appears once.
                Groups = New ObservableCollection(Of String)(autoDimSettings.ListGroupAutoDimension.Select(Function(x) x.SelGroup).Distinct().ToList())

                GroupsToLevels.Clear()
                '' Populate the GroupsToLevels dictionary
                For Each groupAutoDim As GroupAutoDimension In autoDimSettings.ListGroupAutoDimension
                    Dim groupName As String = groupAutoDim.SelGroup
                    Dim projectLevel As ProjectLevel = groupAutoDim.SelLevel

                    ' The first time a group name is seen it gets an empty list, and later entries
                    ' for the same group append to it. Example: entries (A,L1), (B,L1), (A,L2)
                    ' give A→[L1,L2] and B→[L1].
                    If Not GroupsToLevels.ContainsKey(groupName) Then
                        GroupsToLevels.Add(groupName, New List(Of ProjectLevel))
                    End If

                    GroupsToLevels(groupName).Add(projectLevel)
                Next

                '' Initialize the combobox and label
                If GroupsToLevels.Count > 0 Then
                    ' This block runs only when at least one group exists; with none, SelGroup,
                    ' Levels and SelLevel keep their old values. Otherwise the first entry the
                    ' dictionary enumerates becomes the selected group, its levels are loaded and
                    ' the first level is picked. In the A/B example that is group A with L1.
                    Dim firstGroup = GroupsToLevels.FirstOrDefault()
                    SelGroup = firstGroup.Key
                    Levels = New ObservableCollection(Of ProjectLevel)(firstGroup.Value)
                    SelLevel = Levels.FirstOrDefault()
                End If
            End If

            LogService._logger.LogInformation($"{NameOf(ucAutoDimBlocks)}.{NameOf(SetDataGroupLevelWithinGroupDimension)} END")
        End Sub

        ''' <summary>
        ''' Refills Levels for the current group from GroupsToLevels and selects its first level.
        ''' </summary>
        Private Sub SelGroup_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
            LogService._logger.LogInformation($"{NameOf(ucAutoDimBlocks)}.{NameOf(SelGroup_SelectionChanged)} START")

            ' SelGroup must already hold the new selection and be a key loaded by the last
            ' settings read. Any other value leaves the level list empty.
            Dim groupLevels As List(Of ProjectLevel) = Nothing
            If SelGroup Is Nothing OrElse Not GroupsToLevels.TryGetValue(SelGroup, groupLevels) Then
                groupLevels = New List(Of ProjectLevel)
            End If
            ' A new collection is assigned even when the list is empty, so levels from the
            ' previous group never linger. In that case SelLevel becomes Nothing, which turns off
            ' group layering and tagging in the commands.
            Levels = New ObservableCollection(Of ProjectLevel)(groupLevels)
            SelLevel = Levels.FirstOrDefault()

            LogService._logger.LogInformation($"{NameOf(ucAutoDimBlocks)}.{NameOf(SelGroup_SelectionChanged)} END")
        End Sub
        '======================================================================
        '  Begin Wall Block logic
        '======================================================================

        Public ReadOnly Property InsertWallCommand As ICommand
            Get
                ' Each read of this property returns a new RelayCommand wrapping the execute and
                ' can-execute handlers below.
                Return New RelayCommand(AddressOf InsertWallCommand_Execute, AddressOf InsertWallCommand_CanExecute)
            End Get
        End Property

        ''' <summary>
        ''' Enabled whenever any wall side is set. After RefreshAll that normally holds, because
        ''' RefreshAll restores WallFront when all four are False.
        ''' </summary>
        Private Function InsertWallCommand_CanExecute(ByVal obj As Object) As Boolean
            If WallFront = True OrElse WallBack = True OrElse WallLeft = True OrElse WallRight = True Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Places wall dimension blocks one after another. The layer is resolved once before the
        ''' loop. Each pass locks the document, opens a transaction and drags a preview with the
        ''' jig. On OK it appends a reference to the current space, commits, and tags the reference
        ''' with the group and level. A non-OK prompt result ends the loop.
        ''' </summary>
        Private Sub InsertWallCommand_Execute()
            LogService._logger.LogInformation($"{NameOf(ucAutoDimBlocks)}.{NameOf(InsertWallCommand_Execute)} START")

            WallBlockActive = True

            ' Get the current document and database, and start a transaction
            Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            Dim db As Database = doc.Database
            Dim ed As Editor = doc.Editor
            ' One AutoDimBlocks instance serves every pass, and it is handed to each jig through
            ' _AdimBlks, so the jig and the insertion share it.
            Dim myAutoDimBlocks As New AutoDimBlocks(doc)

            Dim autoDimSettings As AutoDimSettings = DwgTools.GetAutoDimSettings(doc, True)
            ' Layer precedence: the matching group/level entry's SelLayer when group mode is on,
            ' both selections are set and an entry matches; otherwise the settings' AutoDimLayer;
            ' and layer 0 whenever the resolved id is invalid. Example: group A with level L2
            ' matching an entry whose SelLayer is named X gives layer X.
            Dim layerId As ObjectId = DwgTools.GetLayerId(db, autoDimSettings.AutoDimLayer.Name)

            If EnableGroupAutoDimension AndAlso SelGroup IsNot Nothing AndAlso SelGroup <> "" AndAlso SelLevel IsNot Nothing Then
                ' Levels are matched by Name rather than by object, so a level taken from
                ' GroupsToLevels matches the settings entry read here when the names agree. The
                ' first match wins.
                Dim SelGroupAutoDimension As GroupAutoDimension = autoDimSettings.ListGroupAutoDimension.Where(Function(x) x.SelGroup = SelGroup AndAlso x.SelLevel.Name = SelLevel.Name).FirstOrDefault()
                If SelGroupAutoDimension IsNot Nothing Then
                    layerId = DwgTools.GetLayerId(db, SelGroupAutoDimension.SelLayer.Name)
                End If
            End If
            ' Whatever the earlier lookups returned, an invalid id is replaced by the lookup of
            ' layer 0.
            If layerId.IsValid = False Then
                layerId = DwgTools.GetLayerId(db, "0")
            End If

            ' Declared outside the loop and passed to DragMe. Each new reference is created at
            ' whatever value this holds after that call.
            Dim insertPoint As Point3d

            '' Loop until the user cancels the operation
            Do
                ' The document lock and the transaction are scoped to one pass, so each placed
                ' block commits on its own. An exception in one pass discards only that pass, and
                ' the loop then prompts again.
                Using doc.LockDocument()
                    Try
                        Using Tr As Transaction = db.TransactionManager.StartTransaction()
                            Dim myJig As AutoDimWallBlockJig = New AutoDimWallBlockJig()
                            myJig._AdimBlks = myAutoDimBlocks
                            ' Any status other than OK, such as a cancel, leaves the loop. The
                            ' transaction is then disposed without Commit, so nothing from that
                            ' pass is written.
                            Dim JigResult As PromptResult = myJig.DragMe(insertPoint)
                            If JigResult.Status = PromptStatus.OK Then
                                Dim btr As BlockTableRecord = Tr.GetObject(db.CurrentSpaceId, OpenMode.ForWrite)
                                Dim insert As BlockReference

                                ' The side flags are read through psAutoDimBlocks.ucAutoDimBlocks
                                ' rather than from this instance. Corner combinations are tested
                                ' before single sides, so Front with Left yields Wall_FL, not
                                ' Wall_F. With Front alone, the fifth branch picks Wall_F.
                                If psAutoDimBlocks.ucAutoDimBlocks.WallFront = True AndAlso psAutoDimBlocks.ucAutoDimBlocks.WallLeft = True Then
                                    insert = New BlockReference(insertPoint, myAutoDimBlocks.Wall_FL)
                                ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallFront = True AndAlso psAutoDimBlocks.ucAutoDimBlocks.WallRight = True Then
                                    insert = New BlockReference(insertPoint, myAutoDimBlocks.Wall_FR)
                                ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallBack = True AndAlso psAutoDimBlocks.ucAutoDimBlocks.WallLeft = True Then
                                    insert = New BlockReference(insertPoint, myAutoDimBlocks.Wall_BL)
                                ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallBack = True AndAlso psAutoDimBlocks.ucAutoDimBlocks.WallRight = True Then
                                    insert = New BlockReference(insertPoint, myAutoDimBlocks.Wall_BR)
                                ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallFront = True Then
                                    insert = New BlockReference(insertPoint, myAutoDimBlocks.Wall_F)
                                ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallBack = True Then
                                    insert = New BlockReference(insertPoint, myAutoDimBlocks.Wall_B)
                                ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallLeft = True Then
                                    insert = New BlockReference(insertPoint, myAutoDimBlocks.Wall_L)
                                ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallRight = True Then
                                    insert = New BlockReference(insertPoint, myAutoDimBlocks.Wall_R)
                                Else
                                    ' Reached only when no wall flag is set. The loop ends without
                                    ' inserting anything.
                                    Exit Do
                                End If

                                If insert IsNot Nothing Then
                                    ' A uniform scale equal to one inch expressed in drawing
                                    ' units, applied on all three axes.
                                    Dim scaleFactor As Double = ConverterUnitUtils.FromInchesToDrawingUnitsValue(1)
                                    insert.ScaleFactors = New Scale3d(scaleFactor, scaleFactor, scaleFactor)
                                End If

                                ' The layer is set before the reference is appended, so it is
                                ' created on the resolved layer.
                                insert.LayerId = layerId
                                ' The debug entry records the handle and the layer handle as they
                                ' stand before AppendEntity.
                                LogService._logger.LogDebug($"{NameOf(InsertWallCommand_Execute)}", New Dictionary(Of String, String) From {
                                    {"insert.Handle", insert.Handle.ToString()},
                                    {"insert.LayerId.Handle", insert.LayerId.Handle.ToString()}
                                })

                                ' AppendEntity and AddNewlyCreatedDBObject must both run before
                                ' Commit so the transaction owns the new reference. Commit then
                                ' writes it to the current space.
                                btr.AppendEntity(insert)
                                Tr.AddNewlyCreatedDBObject(insert, True)

                                Tr.Commit()

                                '' Save the AutoDimBlock on dictionary of extesion data
                                If insert IsNot Nothing Then
                                    ' Tagging runs after Commit, and only in group mode with both
                                    ' selections set. SaveAutoDimBlock receives the group name and
                                    ' the level's Name.
                                    If EnableGroupAutoDimension AndAlso SelGroup IsNot Nothing AndAlso SelGroup <> "" AndAlso SelLevel IsNot Nothing Then
                                        DwgTools.SaveAutoDimBlock(insert, SelGroup, SelLevel.Name)
                                    End If
                                End If
                            Else
                                Exit Do
                            End If
                        End Using
                    Catch ex As Exception
                        ' Errors are logged and echoed to the command line. The loop then
                        ' continues with a new prompt instead of stopping.
                        LogService._logger.LogError($"Error in {NameOf(InsertWallCommand_Execute)}", ex)
                        ed.WriteMessage(ex.ToString)
                    End Try
                End Using
            Loop

            ' Reached once the loop ends, either through a non-OK prompt or because no side flag
            ' is set.
            WallBlockActive = False

            LogService._logger.LogInformation($"{NameOf(ucAutoDimBlocks)}.{NameOf(InsertWallCommand_Execute)} END")
        End Sub

        Public ReadOnly Property ModifyWallCommand As ICommand
            Get
                ' Each read returns a new RelayCommand for the modify action.
                Return New RelayCommand(AddressOf ModifyWallCommand_Execute, AddressOf ModifyWallCommand_CanExecute)
            End Get
        End Property

        ''' <summary>
        ''' Uses the same rule as insertion: at least one wall side must be set.
        ''' </summary>
        Private Function ModifyWallCommand_CanExecute(ByVal obj As Object) As Boolean
            If WallFront = True OrElse WallBack = True OrElse WallLeft = True OrElse WallRight = True Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Changes existing dimension block references instead of creating new ones. Each pass asks
        ''' the user to pick a reference and points it at the block definition matching the current
        ''' wall flags. It then moves the reference to the resolved layer, commits, tags it in group
        ''' mode and regenerates the display.
        ''' </summary>
        Private Sub ModifyWallCommand_Execute()
            LogService._logger.LogInformation($"{NameOf(ucAutoDimBlocks)}.{NameOf(ModifyWallCommand_Execute)} START")

            WallBlockActive = True

            ' Get the current document and database, and start a transaction
            Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            Dim db As Database = doc.Database
            Dim ed As Editor = doc.Editor

            Dim autoDimSettings As AutoDimSettings = DwgTools.GetAutoDimSettings(doc, True)
            ' Resolved with the same precedence as for insertion, so a modified block ends up on
            ' the layer a new one would get.
            Dim layerId As ObjectId = DwgTools.GetLayerId(db, autoDimSettings.AutoDimLayer.Name)
            '' Get the correct AutoDimension Layer based on selections
            If EnableGroupAutoDimension AndAlso SelGroup IsNot Nothing AndAlso SelGroup <> "" AndAlso SelLevel IsNot Nothing Then
                Dim SelGroupAutoDimension As GroupAutoDimension = autoDimSettings.ListGroupAutoDimension.Where(Function(x) x.SelGroup = SelGroup AndAlso x.SelLevel.Name = SelLevel.Name).FirstOrDefault()
                If SelGroupAutoDimension IsNot Nothing Then
                    layerId = DwgTools.GetLayerId(db, SelGroupAutoDimension.SelLayer.Name)
                End If
            End If
            If layerId.IsValid = False Then
                layerId = DwgTools.GetLayerId(db, "0")
            End If

            Dim myAutoDimBlocks As New AutoDimBlocks(doc)

            '' Loop until the user cancels the operation
            Do
                Using doc.LockDocument()
                    Try
                    Using Tr As Transaction = db.TransactionManager.StartTransaction()
                        ' A null ObjectId, tested by comparing with Nothing, ends the loop, and
                        ' the transaction is disposed uncommitted.
                        Dim brID As ObjectId = UserInput.SelectAutoDimBlockRef()
                        If brID = Nothing Then
                            Exit Do
                        End If
                        ' Opened for write because its block definition and layer are replaced in
                        ' place.
                        Dim br As BlockReference = Tr.GetObject(brID, OpenMode.ForWrite)

                        ' Uses the same precedence as insertion: corner pairs first, then single
                        ' sides.
                        If psAutoDimBlocks.ucAutoDimBlocks.WallFront = True AndAlso psAutoDimBlocks.ucAutoDimBlocks.WallLeft = True Then
                            ' Assigning BlockTableRecord swaps the definition the reference shows
                            ' while keeping its insertion point, rotation and scale.
                            br.BlockTableRecord = myAutoDimBlocks.Wall_FL
                        ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallFront = True AndAlso psAutoDimBlocks.ucAutoDimBlocks.WallRight = True Then
                            br.BlockTableRecord = myAutoDimBlocks.Wall_FR
                        ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallBack = True AndAlso psAutoDimBlocks.ucAutoDimBlocks.WallLeft = True Then
                            br.BlockTableRecord = myAutoDimBlocks.Wall_BL
                        ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallBack = True AndAlso psAutoDimBlocks.ucAutoDimBlocks.WallRight = True Then
                            br.BlockTableRecord = myAutoDimBlocks.Wall_BR
                        ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallFront = True Then
                            br.BlockTableRecord = myAutoDimBlocks.Wall_F
                        ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallBack = True Then
                            br.BlockTableRecord = myAutoDimBlocks.Wall_B
                        ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallLeft = True Then
                            br.BlockTableRecord = myAutoDimBlocks.Wall_L
                        ElseIf psAutoDimBlocks.ucAutoDimBlocks.WallRight = True Then
                            br.BlockTableRecord = myAutoDimBlocks.Wall_R
                        Else
                            Exit Do
                        End If

                        ' The picked reference is moved to the resolved layer even if it was on
                        ' another one before.
                        br.LayerId = layerId
                        Tr.Commit()

                        If EnableGroupAutoDimension AndAlso SelGroup IsNot Nothing AndAlso SelGroup <> "" AndAlso SelLevel IsNot Nothing Then
                            DwgTools.SaveAutoDimBlock(br, SelGroup, SelLevel.Name)
                        End If

                        ' Regen redraws the drawing so the swapped definition shows at once.
                        ed.Regen()
                    End Using
                    Catch ex As Exception
                        ' After logging, the loop prompts for the next reference.
                        LogService._logger.LogError($"Error in {NameOf(ModifyWallCommand_Execute)}", ex)
                        ed.WriteMessage(ex.ToString)
                    End Try
                End Using
            Loop

            WallBlockActive = False

            LogService._logger.LogInformation($"{NameOf(ucAutoDimBlocks)}.{NameOf(ModifyWallCommand_Execute)} END")
        End Sub

        '======================================================================
        '  Begin Opening Block logic
        '======================================================================

        Public ReadOnly Property InsertOpeningCommand As ICommand
            Get
                ' Each read returns a new RelayCommand for opening insertion.
                Return New RelayCommand(AddressOf InsertOpeningCommand_Execute, AddressOf InsertOpeningCommand_CanExecute)
            End Get
        End Property

        ''' <summary>
        ''' Enabled when any opening side is set.
        ''' </summary>
        Private Function InsertOpeningCommand_CanExecute(ByVal obj As Object) As Boolean
            If OpeningFront = True OrElse OpeningBack = True OrElse OpeningLeft = True OrElse OpeningRight = True Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Follows the same flow as wall insertion, using the opening jig and the four single-side
        ''' opening blocks.
        ''' </summary>
        Private Sub InsertOpeningCommand_Execute()
            LogService._logger.LogInformation($"{NameOf(ucAutoDimBlocks)}.{NameOf(InsertOpeningCommand_Execute)} START")

            OpeningBlockActive = True

            ' Get the current document and database, and start a transaction
            Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            Dim db As Database = doc.Database
            Dim ed As Editor = doc.Editor
            Dim myAutoDimBlocks As New AutoDimBlocks(doc)

            Dim autoDimSettings As AutoDimSettings = DwgTools.GetAutoDimSettings(doc, True)
            Dim layerId As ObjectId = DwgTools.GetLayerId(db, autoDimSettings.AutoDimLayer.Name)

            If EnableGroupAutoDimension AndAlso SelGroup IsNot Nothing AndAlso SelGroup <> "" AndAlso SelLevel IsNot Nothing Then
                Dim SelGroupAutoDimension As GroupAutoDimension = autoDimSettings.ListGroupAutoDimension.Where(Function(x) x.SelGroup = SelGroup AndAlso x.SelLevel.Name = SelLevel.Name).FirstOrDefault()
                If SelGroupAutoDimension IsNot Nothing Then
                    layerId = DwgTools.GetLayerId(db, SelGroupAutoDimension.SelLayer.Name)
                End If
            End If
            If layerId.IsValid = False Then
                layerId = DwgTools.GetLayerId(db, "0")
            End If

            Dim insertPoint As Point3d

            '' Loop until the user cancels the operation
            Do
                Using doc.LockDocument()
                    Try
                        Using Tr As Transaction = db.TransactionManager.StartTransaction()
                            Dim myJig As AutoDimOpeningBlockJig = New AutoDimOpeningBlockJig()
                            myJig._AdimBlks = myAutoDimBlocks
                            Dim JigResult As PromptResult = myJig.DragMe(insertPoint)
                            If JigResult.Status = PromptStatus.OK Then
                                Dim btr As BlockTableRecord = Tr.GetObject(db.CurrentSpaceId, OpenMode.ForWrite)
                                Dim insert As BlockReference

                                ' Openings have no corner variants. The first set flag in the
                                ' order Front, Back, Left, Right decides, so if several were set
                                ' Front would win.
                                If psAutoDimBlocks.ucAutoDimBlocks.OpeningFront = True Then
                                    insert = New BlockReference(insertPoint, myAutoDimBlocks.Opening_F)
                                ElseIf psAutoDimBlocks.ucAutoDimBlocks.OpeningBack = True Then
                                    insert = New BlockReference(insertPoint, myAutoDimBlocks.Opening_B)
                                ElseIf psAutoDimBlocks.ucAutoDimBlocks.OpeningLeft = True Then
                                    insert = New BlockReference(insertPoint, myAutoDimBlocks.Opening_L)
                                ElseIf psAutoDimBlocks.ucAutoDimBlocks.OpeningRight = True Then
                                    insert = New BlockReference(insertPoint, myAutoDimBlocks.Opening_R)
                                Else
                                    ' Reached only when no opening flag is set. The loop ends with
                                    ' nothing inserted.
                                    Exit Do
                                End If

                                If insert IsNot Nothing Then
                                    ' The same one-inch uniform scale as for wall blocks.
                                    Dim scaleFactor As Double = ConverterUnitUtils.FromInchesToDrawingUnitsValue(1)
                                    insert.ScaleFactors = New Scale3d(scaleFactor, scaleFactor, scaleFactor)
                                End If

                                insert.LayerId = layerId
                                LogService._logger.LogDebug($"{NameOf(InsertOpeningCommand_Execute)}", New Dictionary(Of String, String) From {
                                    {"insert.Handle", insert.Handle.ToString()},
                                    {"insert.LayerId.Handle", insert.LayerId.Handle.ToString()}
                                })
                                btr.AppendEntity(insert)
                                Tr.AddNewlyCreatedDBObject(insert, True)

                                Tr.Commit()

                                ' Save the AutoDimBlock on dictionary of extesion data
                                If insert IsNot Nothing Then
                                    ' Openings are tagged under the same conditions as walls:
                                    ' group mode on and both selections present.
                                    If EnableGroupAutoDimension AndAlso SelGroup IsNot Nothing AndAlso SelGroup <> "" AndAlso SelLevel IsNot Nothing Then
                                        DwgTools.SaveAutoDimBlock(insert, SelGroup, SelLevel.Name)
                                    End If
                                End If

                            Else
                                Exit Do
                            End If
                        End Using
                    Catch ex As Exception
                        ' Here the message is written before logging, and either way the loop goes
                        ' on.
                        ed.WriteMessage(ex.ToString)
                        LogService._logger.LogError($"Error in {NameOf(InsertOpeningCommand_Execute)}", ex)
                    End Try
                End Using
            Loop

            ' Cleared once the opening loop has ended.
            OpeningBlockActive = False

            LogService._logger.LogInformation($"{NameOf(ucAutoDimBlocks)}.{NameOf(InsertOpeningCommand_Execute)} END")
        End Sub

        Public ReadOnly Property ModifyOpeningCommand As ICommand
            Get
                ' Each read returns a new RelayCommand for modifying openings.
                Return New RelayCommand(AddressOf ModifyOpeningCommand_Execute, AddressOf ModifyOpeningCommand_CanExecute)
            End Get
        End Property

        ''' <summary>
        ''' Enabled when any opening side is set.
        ''' </summary>
        Private Function ModifyOpeningCommand_CanExecute(ByVal obj As Object) As Boolean
            If OpeningFront = True OrElse OpeningBack = True OrElse OpeningLeft = True OrElse OpeningRight = True Then
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Swaps picked references to the opening block that matches the current side, using the
        ''' same layer, tagging and regen steps as the wall modify loop.
        ''' </summary>
        Private Sub ModifyOpeningCommand_Execute()
            LogService._logger.LogInformation($"{NameOf(ucAutoDimBlocks)}.{NameOf(ModifyOpeningCommand_Execute)} START")

            OpeningBlockActive = True

            ' Get the current document and database, and start a transaction
            Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            Dim db As Database = doc.Database
            Dim ed As Editor = doc.Editor

            Dim autoDimSettings As AutoDimSettings = DwgTools.GetAutoDimSettings(doc, True)
            Dim layerId As ObjectId = DwgTools.GetLayerId(db, autoDimSettings.AutoDimLayer.Name)
            '' Get the correct AutoDimension Layer based on selections
            If EnableGroupAutoDimension AndAlso SelGroup IsNot Nothing AndAlso SelGroup <> "" AndAlso SelLevel IsNot Nothing Then
                Dim SelGroupAutoDimension As GroupAutoDimension = autoDimSettings.ListGroupAutoDimension.Where(Function(x) x.SelGroup = SelGroup AndAlso x.SelLevel.Name = SelLevel.Name).FirstOrDefault()
                If SelGroupAutoDimension IsNot Nothing Then
                    layerId = DwgTools.GetLayerId(db, SelGroupAutoDimension.SelLayer.Name)
                End If
            End If
            If layerId.IsValid = False Then
                layerId = DwgTools.GetLayerId(db, "0")
            End If

            Dim myAutoDimBlocks As New AutoDimBlocks(doc)

            '' Loop until the user cancels the operation
            Do
                Using doc.LockDocument()
                    Try
                    Using Tr As Transaction = db.TransactionManager.StartTransaction()
                        Dim brID As ObjectId = UserInput.SelectAutoDimBlockRef()
                        ' A null id from the selection ends the loop without committing.
                        If brID = Nothing Then
                            Exit Do
                        End If
                        Dim br As BlockReference = Tr.GetObject(brID, OpenMode.ForWrite)

                        ' Uses the same single-side order as opening insertion.
                        If psAutoDimBlocks.ucAutoDimBlocks.OpeningFront = True Then
                            br.BlockTableRecord = myAutoDimBlocks.Opening_F
                        ElseIf psAutoDimBlocks.ucAutoDimBlocks.OpeningBack = True Then
                            br.BlockTableRecord = myAutoDimBlocks.Opening_B
                        ElseIf psAutoDimBlocks.ucAutoDimBlocks.OpeningLeft = True Then
                            br.BlockTableRecord = myAutoDimBlocks.Opening_L
                        ElseIf psAutoDimBlocks.ucAutoDimBlocks.OpeningRight = True Then
                            br.BlockTableRecord = myAutoDimBlocks.Opening_R
                        Else
                            Exit Do
                        End If

                        br.LayerId = layerId
                        Tr.Commit()

                        If EnableGroupAutoDimension AndAlso SelGroup IsNot Nothing AndAlso SelGroup <> "" AndAlso SelLevel IsNot Nothing Then
                            DwgTools.SaveAutoDimBlock(br, SelGroup, SelLevel.Name)
                        End If

                        ' Redraws so the new opening definition is visible.
                        ed.Regen()
                    End Using
                    Catch ex As Exception
                        ed.WriteMessage(ex.ToString)
                        LogService._logger.LogError($"Error in {NameOf(ModifyOpeningCommand_Execute)}", ex)
                    End Try
                End Using
            Loop

            OpeningBlockActive = False

            LogService._logger.LogInformation($"{NameOf(ucAutoDimBlocks)}.{NameOf(ModifyOpeningCommand_Execute)} END")
        End Sub


        Public ReadOnly Property RefreshCommand As ICommand
            Get
                ' Each read returns a new RelayCommand for refresh.
                Return New RelayCommand(AddressOf RefreshCommand_Execute, AddressOf RefreshCommand_CanExecute)
            End Get
        End Property

        Private Function RefreshCommand_CanExecute(ByVal obj As Object) As Boolean
            ' Refresh is always available.
            Return True
        End Function

        ''' <summary>
        ''' Shows the palette set again at its default size when it exists, then reloads the group
        ''' and level data from the drawing. It does not call RefreshAll, so the side flags stay as
        ''' they are.
        ''' </summary>
        Private Sub RefreshCommand_Execute()
            LogService._logger.LogInformation($"{NameOf(ucAutoDimBlocks)}.{NameOf(RefreshCommand_Execute)} START")

            '' Restore the Property Palette Visibility and Size
            If psAutoDimBlocks.ps IsNot Nothing Then
                ' Visible and Size are set only when psAutoDimBlocks.ps is not Nothing; otherwise
                ' this part is skipped.
                psAutoDimBlocks.ps.Visible = True
                psAutoDimBlocks.ps.Size = psAutoDimBlocks.DefaultSize
            End If
            SetDataGroupLevelWithinGroupDimension()

            LogService._logger.LogInformation($"{NameOf(ucAutoDimBlocks)}.{NameOf(RefreshCommand_Execute)} END")
        End Sub

        '/////////////////////////////////////////////////////////////////////////////////////////
        Public Sub New()
            InitializeComponent()
            ' The background is replaced by a fixed brush parsed from a hex colour string only
            ' when the host version passes the major/minor test; other versions keep the XAML
            ' background.
            Dim version = Autodesk.AutoCAD.ApplicationServices.Core.Application.Version
            ' Example: major 24 or above passes on the first test alone; 23.1 passes the second;
            ' 23.0 fails both.
            If version.Major >= 24 OrElse (version.Major >= 23 AndAlso version.Minor >= 1) Then
                Dim brushconverter = New System.Windows.Media.BrushConverter()
                Background = brushconverter.ConvertFrom("#3B4453")
            End If

            ' Order matters here. Group data loads first, then RefreshAll sets WallFront and
            ' OpeningFront, which start False, so the palette opens with one wall side and one
            ' opening side chosen.
            SetDataGroupLevelWithinGroupDimension()

            RefreshAll()
            ' Setting DataContext to the control itself lets the XAML bind directly to the
            ' dependency and command properties declared here.
            DataContext = Me

        End Sub

    End Class

End Namespace
