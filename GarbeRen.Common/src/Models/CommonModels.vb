' Holds the model classes for an option-set tree and for project details and settings. OptSetGroup
' is a tree node that owns child groups and option sets. BuildOptSetTree fills the tree one option
' group level at a time, creating a child for each selection that matches at least one set, and
' moves matching sets out of the supplied list into the deepest groups. It then sweeps upward with
' AddRemainingSets so broader ancestors collect what their descendants left, and any leftovers
' land on the root. The selection and expansion helpers walk the same tree recursively, while the
' remaining classes are DependencyObjects whose CLR properties wrap registered dependency
' properties.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Data
Imports GarbeRen.Common.Helpers

Namespace Models

    ''' <summary>
    ''' Named GarbeRen Option Set Group/Sub-Group structure used to generate a multi-level
    ''' tree structure of named Option Set Groups containing Option Sets
    ''' </summary>
    ''' <remarks></remarks>
    Public Class OptSetGroup
        Inherits ObjectBase

        ''' <summary>
        ''' Only a file name is kept. BuildOptSetTree and AddNestedOptSets pass it to
        ''' GarbeRenXml.GetOptGroup to load each level's selections, so it must be set before the
        ''' tree is built. Child groups created during the build leave it unset, and the root's
        ''' value is used for every level.
        ''' </summary>
        Public lspecFile As String 'lspec file (no path) that contains the option sets for this group

        ''' <summary>
        ''' Set once a group's option sets have been collected. BuildOptSetTree keeps calling
        ''' AddRemainingSets until every top-level group has this flag, and AddRemainingSets fills a
        ''' group only after none of its children are still unsolved.
        ''' </summary>
        Public Solved As Boolean = False

        Private _Code As String
        Public Property Code As String
            Get
                Return _Code
            End Get
            Set(value As String)
                _Code = value
                RaisePropertyChanged("Code")
            End Set
        End Property

        Private _Name As String
        Public Property Name As String
            Get
                Return _Name
            End Get
            Set(value As String)
                _Name = value
                RaisePropertyChanged("Name")
            End Set
        End Property

        ''' <summary>
        ''' This is the match expression handed to OptionRule.SolveRule. For a top-level group it is
        ''' the selection's own code. For a nested group it is the parent rule joined with " AND "
        ''' and the child code, e.g. parent "A1" and selection "B2" give "A1 AND B2".
        ''' </summary>
        Private _Rule As String
        Public Property Rule As String
            Get
                Return _Rule
            End Get
            Set(value As String)
                _Rule = value
                RaisePropertyChanged("Rule")
            End Set
        End Property

        Private _Groups As New ObservableCollection(Of OptSetGroup)
        Public Property Groups As ObservableCollection(Of OptSetGroup)
            Get
                Return _Groups
            End Get
            Set(value As ObservableCollection(Of OptSetGroup))
                _Groups = value
                RaisePropertyChanged("Groups")
            End Set
        End Property

        ''' <summary>
        ''' Sets placed here have already been removed from the list given to BuildOptSetTree, so
        ''' each set appears under at most one node.
        ''' </summary>
        Private _OptSets As New ObservableCollection(Of OptSet)
        Public Property OptSets As ObservableCollection(Of OptSet)
            Get
                Return _OptSets
            End Get
            Set(value As ObservableCollection(Of OptSet))
                _OptSets = value
                RaisePropertyChanged("OptSets")
            End Set
        End Property

        ''' <summary>
        ''' Builds a new CompositeCollection on every read, with Groups listed ahead of OptSets.
        ''' Each is wrapped in a CollectionContainer so both kinds of item can appear under one node
        ''' from a single items source. The containers point at whichever collection instances the
        ''' properties hold at the time of the read.
        ''' </summary>
        Public ReadOnly Property Children As IList
            Get
                Dim clg As New CollectionContainer()
                clg.Collection = Groups

                Dim clo As New CollectionContainer()
                clo.Collection = OptSets

                Dim cc As New CompositeCollection()
                cc.Add(clg)
                cc.Add(clo)

                Return cc
            End Get
        End Property

        Private _IsSelected As Boolean = False
        Public Property IsSelected() As Boolean
            Get
                Return _IsSelected
            End Get
            Set(ByVal value As Boolean)
                _IsSelected = value
                RaisePropertyChanged("IsSelected")
            End Set
        End Property

        ''' <summary>
        ''' New groups start expanded, and ExpandAllSets(False) collapses every descendant group.
        ''' </summary>
        Private _IsExpanded As Boolean = True
        Public Property IsExpanded() As Boolean
            Get
                Return _IsExpanded
            End Get
            Set(ByVal value As Boolean)
                _IsExpanded = value
                RaisePropertyChanged("IsExpanded")
            End Set
        End Property

        ''' <summary>
        ''' Returns a generic list of selected OptSets
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetSelectedOptSets() As List(Of OptSet)
            Dim SelSets As New List(Of OptSet)
            ' The walk is depth-first, so a group's descendants contribute before its own sets.
            ' With child group G holding selected set X and selected root set Y, the result is X,
            ' Y. Group IsSelected flags play no part here.
            RecursiveGetSelSets(SelSets, Me)
            Return SelSets
        End Function

        ''' <summary>
        ''' Recursively retrieves the selected OptSets
        ''' </summary>
        ''' <param name="SelSets"></param>
        ''' <param name="pg"></param>
        ''' <remarks></remarks>
        Private Sub RecursiveGetSelSets(ByRef SelSets As List(Of OptSet), pg As OptSetGroup)
            For Each i As OptSetGroup In pg.Groups
                RecursiveGetSelSets(SelSets, i)
            Next

            For Each o As OptSet In pg.OptSets
                If o.IsSelected = True Then SelSets.Add(o)
            Next
        End Sub

        ''' <summary>
        ''' Select/Deselect all OptSets recursively
        ''' </summary>
        ''' <param name="sel">True to select, False to deselect</param>
        ''' <remarks></remarks>
        Public Sub SelAllSets(sel As Boolean)
            RecursiveSelAllSets(Me, sel)
        End Sub

        ''' <summary>
        ''' Recursively select sets and groups
        ''' </summary>
        ''' <param name="pg"></param>
        ''' <param name="sel"></param>
        ''' <remarks></remarks>
        Private Sub RecursiveSelAllSets(pg As OptSetGroup, sel As Boolean)
            ' Groups and sets at every depth get the same flag, while the starting node, which is
            ' the root when called from SelAllSets, keeps its own IsSelected.
            For Each grp As OptSetGroup In pg.Groups
                grp.IsSelected = sel
                RecursiveSelAllSets(grp, sel)
            Next
            For Each optst As OptSet In pg.OptSets
                optst.IsSelected = sel
            Next
        End Sub

        ''' <summary>
        ''' Expand/Collapse all OptSets recursively
        ''' </summary>
        ''' <param name="exp">True to expand, False to collapse</param>
        ''' <remarks></remarks>
        Public Sub ExpandAllSets(exp As Boolean)
            RecursiveExpandAllSets(Me, exp)
        End Sub

        ''' <summary>
        ''' Recursively expand sets and groups
        ''' </summary>
        ''' <param name="pg"></param>
        ''' <param name="exp"></param>
        ''' <remarks></remarks>
        Private Sub RecursiveExpandAllSets(pg As OptSetGroup, exp As Boolean)
            ' Only groups carry an expanded state, so option sets are not visited and the starting
            ' node's own IsExpanded is left as is.
            For Each grp As OptSetGroup In pg.Groups
                grp.IsExpanded = exp
                RecursiveExpandAllSets(grp, exp)
            Next
        End Sub

        ''' <summary>
        ''' Initialize the option set tree from list of optsets and optset groups
        ''' </summary>
        ''' <param name="AllOptSets"></param>
        ''' <param name="OptSetGroups"></param>
        ''' <param name="sel"></param>
        ''' <remarks></remarks>
        Public Sub BuildOptSetTree(AllOptSets As List(Of OptSet), OptSetGroups As List(Of OptGroup), sel As Boolean)


            ' Unnamed groups are removed from the caller's own list. Enumerating a ToList copy
            ' lets Remove run without disturbing the loop.
            For Each o As OptGroup In OptSetGroups.ToList
                If String.IsNullOrEmpty(o.Name) Then OptSetGroups.Remove(o)
            Next

            ' The tree is rebuilt from an empty node, so a second call replaces the previous tree
            ' instead of merging into it.
            Groups.Clear()
            OptSets.Clear()

            'recursively add option sets to child option set group(s)
            If OptSetGroups.Count > 0 Then
                With Me
                    Dim grp As OptGroup = OptSetGroups.Item(0)
                    Dim lgrp As OptGroup = GarbeRenXml.GetOptGroup(.lspecFile, grp, True)

                    ' Siblings are built in Name order. This matters because placed sets are
                    ' removed from AllOptSets: a set matching both "Alpha" and "Beta" ends up only
                    ' under the branch built first.
                    Dim OSLst As List(Of OptSel) = (From os In lgrp.OptSels Order By os.Name).ToList

                    For Each os As OptSel In OSLst
                        ' This list is used only as an existence test. A selection gets a child
                        ' group only if some still-unplaced set satisfies its code, so empty
                        ' branches are never created.
                        Dim osgLst As List(Of OptSet) = (From ost In AllOptSets Where OptionRule.SolveRule(ost.OptSels.ToList, os.Code)).ToList

                        If osgLst.Count > 0 Then
                            ' At the top level the selection code serves as both the group's code
                            ' and its rule.
                            Dim osg As New OptSetGroup(os.Code, os.Name, os.Code) With {.IsSelected = sel}
                            .Groups.Add(osg)

                            ' In the single-level case the group is filled directly. Nested
                            ' top-level groups stay unsolved here and are finished by
                            ' AddRemainingSets.
                            If OptSetGroups.Count > 1 Then
                                'add subsequent nested optional set groups
                                AddNestedOptSets(osg, AllOptSets, OptSetGroups, sel, 1)
                            Else
                                'no more nexted optset groups... add option sets to last optset group
                                For Each k As OptSet In (From ost1 In AllOptSets Where OptionRule.SolveRule(ost1.OptSels.ToList, osg.Rule) Order By ost1.Code).ToList
                                    ' Each placed set is removed from AllOptSets, which is the
                                    ' caller's list. A later sibling or a broader ancestor
                                    ' therefore cannot claim it again.
                                    osg.OptSets.Add(k)
                                    AllOptSets.Remove(k)
                                Next
                                osg.Solved = True
                            End If
                        End If
                    Next
                End With
            End If

            Dim repeat As Boolean = False
            Dim grpCount As IEnumerable(Of OptSetGroup)

            ' Each pass settles one more level, working bottom-up. For levels T > M > L, where
            ' only L was solved during the build, pass one fills M and pass two fills T, after
            ' which the loop stops. With no top-level groups it runs once.
            Do
                AddRemainingSets(Me, AllOptSets)

                'check for groups not fully solved...
                grpCount = From osg As OptSetGroup In Groups Where Not osg.Solved = True
                ' repeat becomes True only when no direct child of this node is unsolved. Deeper
                ' groups are not checked here.
                If grpCount.Count > 0 Then
                    repeat = False
                Else
                    repeat = True
                End If
            Loop Until repeat = True


            'add zombie option sets (if all prior attempts to pair them with a corresponding group fails) to the top level option set group
            Dim ZombieSets As List(Of OptSet) = (From ost In AllOptSets Order By ost.Code).ToList
            For Each optset As OptSet In ZombieSets
                OptSets.Add(optset)
            Next
        End Sub

        ''' <summary>
        ''' Cycle thru the tree and add remaining OptSets
        ''' </summary>
        ''' <param name="pg"></param>
        ''' <param name="AllOptSets"></param>
        ''' <remarks></remarks>
        Private Sub AddRemainingSets(pg As OptSetGroup, ByRef AllOptSets As List(Of OptSet))

            ' A group with any unsolved child is descended into instead of being filled, so more
            ' specific descendants take their sets before the ancestor's broader rule sees the
            ' list. Once all of a group's children are solved, it takes every remaining set that
            ' matches its own rule. g.Solved itself is not checked, so an already solved group is
            ' queried again, but its earlier matches are gone and it only picks up leftovers that
            ' match.
            For Each g As OptSetGroup In pg.Groups

                'recurse thru groupsandsets of all top level child groups and sub-groups
                If (From osgTmp In g.Groups Where Not osgTmp.Solved = True).Count > 0 Then
                    AddRemainingSets(g, AllOptSets)
                Else
                    Dim osLst As List(Of OptSet) = (From os1 In AllOptSets Where OptionRule.SolveRule(os1.OptSels.ToList, g.Rule) Order By os1.Code).ToList
                    For Each os As OptSet In osLst
                        g.OptSets.Add(os)
                        AllOptSets.Remove(os)
                    Next
                    g.Solved = True
                End If
            Next
        End Sub

        ''' <summary>
        ''' Builds level c under pg from OptSetGroups(c), recursing with c + 1 until the last index.
        ''' At that last level the groups take their matching sets and are marked solved.
        ''' Intermediate groups are added unsolved and are filled later by AddRemainingSets. pg and
        ''' AllOptSets are never reassigned here; only their contents change.
        ''' </summary>
        Private Sub AddNestedOptSets(ByRef pg As OptSetGroup, ByRef AllOptSets As List(Of OptSet), OptSetGroups As List(Of OptGroup), sel As Boolean, c As Integer)

            Dim grp As OptGroup = OptSetGroups.Item(c)
            Dim lgrp As OptGroup = GarbeRenXml.GetOptGroup(lspecFile, grp, True)
            Dim OSLst As List(Of OptSel) = (From os In lgrp.OptSels Order By os.Name).ToList

            For Each os As OptSel In OSLst
                ' Rules accumulate down the path. With pg.Rule "A1 AND B2" and selection "C3", the
                ' child rule is "A1 AND B2 AND C3", so deeper groups match only sets that satisfy
                ' every ancestor selection.
                Dim strRule As String = pg.Rule & " AND " & os.Code
                Dim osg As New OptSetGroup(os.Code, os.Name, strRule) With {.IsSelected = sel}
                ' The group is created first so that its combined rule can be tested. It is
                ' attached to pg only if some unplaced set satisfies that rule.
                Dim osgLst As List(Of OptSet) = (From ost In AllOptSets Where OptionRule.SolveRule(ost.OptSels.ToList, osg.Rule)).ToList

                If osgLst.Count > 0 Then
                    pg.Groups.Add(osg)

                    If c < OptSetGroups.Count - 1 Then
                        AddNestedOptSets(osg, AllOptSets, OptSetGroups, sel, c + 1)
                    Else
                        'add last embedded option set group and remove the option sets one at a time
                        For Each k As OptSet In (From ost1 In AllOptSets Where OptionRule.SolveRule(ost1.OptSels.ToList, osg.Rule) Order By ost1.Code).ToList
                            osg.OptSets.Add(k)
                            AllOptSets.Remove(k)
                        Next
                        osg.Solved = True
                    End If
                End If
            Next
        End Sub

        Public Sub New()
            'default parameterless constructor, needed by XML serialization
        End Sub

        ''' <summary>
        ''' Assigning through the properties means each value raises PropertyChanged.
        ''' </summary>
        Public Sub New(cd As String, nm As String, rl As String)
            Me.Code = cd
            Me.Name = nm
            Me.Rule = rl
        End Sub

    End Class

    ''' <summary>
    ''' Create custom project details category object
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ProjectDetailsCategory
        Inherits DependencyObject

        ''' <summary>
        ''' Both properties are registered without metadata, so until assigned they read back as
        ''' Nothing.
        ''' </summary>
        Public Shared NameProperty As DependencyProperty = DependencyProperty.Register("Name", GetType(String), GetType(ProjectDetailsCategory))
        Public Shared EntriesProperty As DependencyProperty = DependencyProperty.Register("Entries", GetType(ObservableCollection(Of ProjectDetailsEntry)), GetType(ProjectDetailsCategory))

        Public Property Name As String
            Get
                Return GetValue(NameProperty)
            End Get
            Set(value As String)
                SetValue(NameProperty, value)
            End Set
        End Property

        Public Property Entries As ObservableCollection(Of ProjectDetailsEntry)
            Get
                Return GetValue(EntriesProperty)
            End Get
            Set(ByVal value As ObservableCollection(Of ProjectDetailsEntry))
                SetValue(EntriesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Entries gets a fresh collection so a new category starts with an empty list rather than
        ''' Nothing.
        ''' </summary>
        Public Sub New(_name As String)
            Name = _name
            Entries = New ObservableCollection(Of ProjectDetailsEntry)
        End Sub

    End Class

    ''' <summary>
    ''' Create custom project details entry object
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ProjectDetailsEntry
        Inherits DependencyObject

        Public Shared NameProperty As DependencyProperty = DependencyProperty.Register("Name", GetType(String), GetType(ProjectDetailsEntry))
        Public Shared ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(String), GetType(ProjectDetailsEntry))
        ''' <summary>
        ''' IsChecked is not assigned by the constructor, so it keeps the type default of False.
        ''' </summary>
        Public Shared IsCheckedProperty As DependencyProperty = DependencyProperty.Register("IsChecked", GetType(Boolean), GetType(ProjectDetailsEntry))

        Public Property Name As String
            Get
                Return GetValue(NameProperty)
            End Get
            Set(value As String)
                SetValue(NameProperty, value)
            End Set
        End Property

        Public Property Value As String
            Get
                Return GetValue(ValueProperty)
            End Get
            Set(ByVal value As String)
                SetValue(ValueProperty, value)
            End Set
        End Property

        Public Property IsChecked As Boolean
            Get
                Return GetValue(IsCheckedProperty)
            End Get
            Set(ByVal value As Boolean)
                SetValue(IsCheckedProperty, value)
            End Set
        End Property

        Public Sub New(_name As String, _value As String)
            Name = _name
            Value = _value
        End Sub

    End Class

    ''' <summary>
    ''' Create custom project details file object
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ProjectDetailsFile
        Inherits DependencyObject

        Public Shared FileNameProperty As DependencyProperty = DependencyProperty.Register("FileName", GetType(String), GetType(ProjectDetailsFile))
        Public Shared ProjectDetailsProperty As DependencyProperty = DependencyProperty.Register("ProjectDetails", GetType(ObservableCollection(Of ProjectDetailsCategory)), GetType(ProjectDetailsFile))

        Public Property FileName As String
            Get
                Return GetValue(FileNameProperty)
            End Get
            Set(value As String)
                SetValue(FileNameProperty, value)
            End Set
        End Property

        Public Property ProjectDetails As ObservableCollection(Of ProjectDetailsCategory)
            Get
                Return GetValue(ProjectDetailsProperty)
            End Get
            Set(ByVal value As ObservableCollection(Of ProjectDetailsCategory))
                SetValue(ProjectDetailsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Starts with an empty file name and an empty category list, so a new instance exposes no
        ''' Nothing values.
        ''' </summary>
        Public Sub New()
            FileName = ""
            ProjectDetails = New ObservableCollection(Of ProjectDetailsCategory)
        End Sub

        Public Sub New(_filename As String, _cats As List(Of ProjectDetailsCategory))
            FileName = _filename
            ' The ObservableCollection constructor copies the list's items, so later additions or
            ' removals on _cats are not reflected here. The category objects themselves are
            ' shared.
            ProjectDetails = New ObservableCollection(Of ProjectDetailsCategory)(_cats)
        End Sub

    End Class

    ''' <summary>
    ''' GarbeRen Project settings dependancy object used for XML serialization / deserialization
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ProjectSettings
        Inherits DependencyObject

        ''' <summary>
        ''' These are registered without property metadata, so any property a constructor does not
        ''' assign reads back as its type default: False, 0.0 or Nothing.
        ''' </summary>
        Public Shared ReadOnly IsRotatedPlanProperty As DependencyProperty = DependencyProperty.Register("IsRotatedPlan", GetType(Boolean), GetType(ProjectSettings))
        Public Shared CenterLabelMaxObjectExtentsProperty As DependencyProperty = DependencyProperty.Register("CenterLabelMaxObjectExtents", GetType(Double), GetType(ProjectSettings))
        Public Shared GroupLabelsMaxObjectDistanceProperty As DependencyProperty = DependencyProperty.Register("GroupLabelsMaxObjectDistance", GetType(Double), GetType(ProjectSettings))
        Public Shared ReadOnly IgnoreWarningsWithoutResolutionsProperty As DependencyProperty = DependencyProperty.Register("IgnoreWarningsWithoutResolutions", GetType(Boolean), GetType(ProjectSettings))
        Public Shared ReadOnly ExportDrawingsProperty As DependencyProperty = DependencyProperty.Register("ExportDrawings", GetType(Boolean), GetType(ProjectSettings))
        Public Shared ReadOnly XrayDatabaseProperty As DependencyProperty = DependencyProperty.Register("XrayDatabase", GetType(String), GetType(ProjectSettings))
        Public Shared ReadOnly ReloadLinkedDrawingsAfterSolveProperty As DependencyProperty = DependencyProperty.Register("ReloadLinkedDrawingsAfterSolve", GetType(Boolean), GetType(ProjectSettings))

        Public Property IsRotatedPlan As Boolean
            Get
                Return GetValue(IsRotatedPlanProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsRotatedPlanProperty, value)
            End Set
        End Property

        Public Property CenterLabelMaxObjectExtents As Double
            Get
                Return GetValue(CenterLabelMaxObjectExtentsProperty)
            End Get
            Set(value As Double)
                SetValue(CenterLabelMaxObjectExtentsProperty, value)
            End Set
        End Property

        Public Property GroupLabelsMaxObjectDistance As Double
            Get
                Return GetValue(GroupLabelsMaxObjectDistanceProperty)
            End Get
            Set(value As Double)
                SetValue(GroupLabelsMaxObjectDistanceProperty, value)
            End Set
        End Property

        Public Property IgnoreWarningsWithoutResolutions As Boolean
            Get
                Return GetValue(IgnoreWarningsWithoutResolutionsProperty)
            End Get
            Set(value As Boolean)
                SetValue(IgnoreWarningsWithoutResolutionsProperty, value)
            End Set
        End Property

        Public Property ExportDrawings As Boolean
            Get
                Return GetValue(ExportDrawingsProperty)
            End Get
            Set(value As Boolean)
                SetValue(ExportDrawingsProperty, value)
            End Set
        End Property

        Public Property XrayDatabase As String
            Get
                Return GetValue(XrayDatabaseProperty)
            End Get
            Set(value As String)
                SetValue(XrayDatabaseProperty, value)
            End Set
        End Property

        Public Property ReloadLinkedDrawingsAfterSolve As Boolean
            Get
                Return GetValue(ReloadLinkedDrawingsAfterSolveProperty)
            End Get
            Set(value As Boolean)
                SetValue(ReloadLinkedDrawingsAfterSolveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' CenterLabelMaxObjectExtents, GroupLabelsMaxObjectDistance and ExportDrawings are not
        ''' assigned and stay at 0.0, 0.0 and False. IgnoreWarningsWithoutResolutions is False here,
        ''' whereas the other constructor defaults it to True when the argument is omitted.
        ''' </summary>
        Public Sub New()
            IsRotatedPlan = False
            IgnoreWarningsWithoutResolutions = False
            XrayDatabase = ""
            ReloadLinkedDrawingsAfterSolve = True
        End Sub

        ''' <summary>
        ''' ExportDrawings is not among the parameters and stays False. Every other setting is taken
        ''' from the arguments or their optional defaults.
        ''' </summary>
        Public Sub New(_RotPlan As Boolean, _CtrLblMaxObjExts As Double, _GrpLblsMaxObjDist As Double, Optional _IgnoreWarningsWithoutRes As Boolean = True, Optional _XrayDatabase As String = "", Optional _ReloadLinkedDrawingsAfterSolve As Boolean = True)
            IsRotatedPlan = _RotPlan
            CenterLabelMaxObjectExtents = _CtrLblMaxObjExts
            GroupLabelsMaxObjectDistance = _GrpLblsMaxObjDist
            IgnoreWarningsWithoutResolutions = _IgnoreWarningsWithoutRes
            XrayDatabase = _XrayDatabase
            ReloadLinkedDrawingsAfterSolve = _ReloadLinkedDrawingsAfterSolve
        End Sub
    End Class


End Namespace
