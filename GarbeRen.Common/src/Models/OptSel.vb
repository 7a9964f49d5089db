' Models one selectable option in an option group as a WPF dependency object, so its flags and
' texts can be bound by the UI. Options are matched to each other by Code and to groups by the
' group's Name. GetOptSelFromList finds this option's counterpart in another group list. The two
' IsAbleToBeSelected checks run the shared selection evaluators, on a group collection or on
' groups rebuilt from a spec file, and then read back the resulting selection or enabled state.
' The constructors set every string except Number and start options enabled and visible.
Imports System.Collections.ObjectModel
Imports System.Windows

Namespace Models

    Public Class OptSel
        Inherits DependencyObject

#Region "Properties"
        ''' <summary>
        ''' Registered without metadata, so each property starts at its type's default: False for
        ''' the Boolean ones, and Nothing for the strings and collections until a constructor
        ''' assigns them.
        ''' </summary>
        Public Shared IsLinkedProperty As DependencyProperty = _
            DependencyProperty.Register("IsLinked", _
            GetType(Boolean), GetType(OptSel))

        Public Shared IsSelectedProperty As DependencyProperty = _
            DependencyProperty.Register("IsSelected", _
            GetType(Boolean), GetType(OptSel))

        Public Shared IsEnabledProperty As DependencyProperty = _
           DependencyProperty.Register("IsEnabled", _
           GetType(Boolean), GetType(OptSel))

        Public Shared IsVisibleProperty As DependencyProperty = _
          DependencyProperty.Register("IsVisible", _
          GetType(Boolean), GetType(OptSel))

        ''' <summary>
        ''' Back-reference to the group holding this option. GetOptSelFromList reads its Name, and
        ''' OptSet's name and code builders skip options where it is unset.
        ''' </summary>
        Public Shared OptGroupProperty As DependencyProperty = _
            DependencyProperty.Register("OptGroup", _
            GetType(OptGroup), GetType(OptSel))

        Public Shared IsDefaultProperty As DependencyProperty = _
           DependencyProperty.Register("IsDefault", _
           GetType(Boolean), GetType(OptSel))

        Public Shared CodeProperty As DependencyProperty = _
            DependencyProperty.Register("Code", _
            GetType(String), GetType(OptSel))

        Public Shared NameProperty As DependencyProperty = _
            DependencyProperty.Register("Name", _
            GetType(String), GetType(OptSel))

        Public Shared RuleProperty As DependencyProperty = _
           DependencyProperty.Register("Rule", _
           GetType(String), GetType(OptSel))

        Public Shared AbbrProperty As DependencyProperty = _
           DependencyProperty.Register("Abbr", _
           GetType(String), GetType(OptSel))

        ''' <summary>
        ''' Set by the constructors only when isRevit is True; otherwise it stays Nothing rather
        ''' than an empty string.
        ''' </summary>
        Public Shared NumberProperty As DependencyProperty = _
           DependencyProperty.Register("Number", _
           GetType(String), GetType(OptSel))

        Public Shared IncludeAllOptSetsProperty As DependencyProperty = _
           DependencyProperty.Register("IncludeAllOptSets", _
           GetType(Boolean), GetType(OptSel))

        ''' <summary>
        ''' Each constructor gives every option its own fresh collection, and
        ''' OptSet.SelOptsFromGroups replaces it with an empty one.
        ''' </summary>
        Public Shared CheckedFromPackagesProperty As DependencyProperty = _
           DependencyProperty.Register("CheckedFromPackages", _
           GetType(ObservableCollection(Of OptPackage)), GetType(OptSel))

#End Region

#Region "Public Methods"
        ''' <summary>
        ''' Finds the counterpart of this option in ogList: first a group whose Name equals this
        ''' option's OptGroup Name, then an option in that group with the same Code. It returns
        ''' Nothing when nothing matches. This option's OptGroup must be set, because its Name is
        ''' read for each group in the list.
        ''' </summary>
        Public Function GetOptSelFromList(ogList As List(Of OptGroup)) As OptSel
            Dim foundOptSel As OptSel = Nothing
            For Each tmpOptGroup As OptGroup In ogList
                If tmpOptGroup.Name = OptGroup.Name Then
                    For Each tmpOptSel As OptSel In tmpOptGroup.OptSels
                        If tmpOptSel.Code = Code Then
                            foundOptSel = tmpOptSel
                            ' Returns at the first hit. A later group with the same Name is
                            ' searched only when an earlier one has no option with this Code.
                            Return foundOptSel
                        End If
                    Next
                End If
            Next

            Return foundOptSel
        End Function

        ''' <summary>
        ''' Snapshots IsSelected for every option in the first group that holds this Code. It then
        ''' lets EvalSelections.EvalMultiSel act on that group's instance of the option and
        ''' snapshots again. It returns True only if both lists match position by position: for
        ''' example, [True, False, False] before and [True, True, False] after gives False. The
        ''' evaluator's changes stay on the collection's objects, and nothing here restores them.
        ''' Such a group must exist, or FirstOrDefault yields Nothing.
        ''' </summary>
        Public Function IsAbleToBeSelectedWithinGroup(tmpOptGroups As ObservableCollection(Of OptGroup)) As Boolean
            'Select optGroup that contains the current optSel
            Dim itOptGroup = From optGroup In tmpOptGroups
                             Where optGroup.OptSels.Any(Function(x) x.Code = Code)

            ' The query above is deferred and runs again at each FirstOrDefault. It filters only
            ' on Code, so all three calls reach the same group while codes are unchanged.
            Dim before As List(Of Boolean) = itOptGroup.FirstOrDefault.OptSels.Select(Function(optSel) optSel.IsSelected).ToList


            ' The group's own instance is passed on, not Me, so the evaluation works on the object
            ' whose state the snapshots read.
            Dim tmpOptSels As List(Of OptSel) = itOptGroup.FirstOrDefault.OptSels.Where(Function(optSel) optSel.Code.Equals(Me.Code)).ToList
            EvalSelections.EvalMultiSel(tmpOptSels.FirstOrDefault)

            Dim after As List(Of Boolean) = itOptGroup.FirstOrDefault.OptSels.Select(Function(optSel) optSel.IsSelected).ToList

            Return before.SequenceEqual(after)
        End Function

        ''' <summary>
        ''' Rebuilds the option groups from the spec file at lspecFile, with tmpOptSels as the
        ''' current selections. It runs EvalSelections.EvalOptSels over them and reports whether
        ''' this option's copy stays enabled. Only the first option found with this Code decides,
        ''' and First throws if the rebuilt groups hold no option with this Code.
        ''' </summary>
        Public Function IsAbleToBeSelectedWithinOptionSet(lspecFile As String, tmpOptSels As ObservableCollection(Of OptSel)) As Boolean
            Dim _selectable As Boolean = True

            'exclusive check
            Dim tmpOptGroups As ObservableCollection(Of OptGroup) = GarbeRenXml.GetOptGroups(lspecFile, tmpOptSels.ToList, Nothing, True)
            EvalSelections.EvalOptSels(tmpOptGroups, False)

            Dim it As List(Of OptSel) = (From [group] In tmpOptGroups
                                         From optSel In [group].OptSels
                                         Where optSel.Code = Me.Code
                                         Select optSel).ToList

            If it.First().IsEnabled = False Then _selectable = False

            'End of Exclusive check

            Return _selectable
        End Function
#End Region

#Region "New"
        Public Sub New(Optional isRevit As Boolean = False)
            Code = ""
            Name = ""
            Rule = ""
            Abbr = ""
            If isRevit Then Number = ""
            IsEnabled = True
            IsVisible = True
            CheckedFromPackages = New ObservableCollection(Of OptPackage)
        End Sub

        Public Sub New(_code As String, Optional _name As String = "", Optional isRevit As Boolean = False)
            Code = _code
            Name = _name
            Rule = ""
            Abbr = ""
            If isRevit Then Number = ""
            IsEnabled = True
            IsVisible = True
            CheckedFromPackages = New ObservableCollection(Of OptPackage)
        End Sub

        ''' <summary>
        ''' og may be left Nothing and attached later. num is kept only when isRevit is True, so a
        ''' number passed without that flag is dropped.
        ''' </summary>
        Public Sub New(cd As String, nm As String, rl As String, abr As String, def As Boolean, Optional og As OptGroup = Nothing, Optional isRevit As Boolean = False, Optional num As String = "")
            Code = cd
            Name = nm
            Rule = rl
            Abbr = abr
            IsDefault = def
            OptGroup = og
            If isRevit Then Number = num
            IsEnabled = True
            IsVisible = True
            CheckedFromPackages = New ObservableCollection(Of OptPackage)
        End Sub
#End Region

#Region "Properties"

        ''' <summary>
        ''' These wrappers route reads and writes through GetValue and SetValue so bindings see each
        ''' change; the getters rely on implicit conversion from Object.
        ''' </summary>
        Public Property IsLinked As Boolean
            Get
                Return GetValue(IsLinkedProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsLinkedProperty, value)
            End Set
        End Property

        Public Property IsSelected As Boolean
            Get
                Return GetValue(IsSelectedProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsSelectedProperty, value)
            End Set
        End Property

        Public Property IsEnabled As Boolean
            Get
                Return GetValue(IsEnabledProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsEnabledProperty, value)
            End Set
        End Property

        Public Property IsVisible As Boolean
            Get
                Return GetValue(IsVisibleProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsVisibleProperty, value)
            End Set
        End Property

        Public Property OptGroup As OptGroup
            Get
                Return GetValue(OptGroupProperty)
            End Get
            Set(value As OptGroup)
                SetValue(OptGroupProperty, value)
            End Set
        End Property

        Public Property IsDefault As Boolean
            Get
                Return GetValue(IsDefaultProperty)
            End Get
            Set(value As Boolean)
                SetValue(IsDefaultProperty, value)
            End Set
        End Property

        Public Property Code As String
            Get
                Return GetValue(CodeProperty)
            End Get
            Set(value As String)
                SetValue(CodeProperty, value)
            End Set
        End Property

        Public Property Name As String
            Get
                Return GetValue(NameProperty)
            End Get
            Set(value As String)
                SetValue(NameProperty, value)
            End Set
        End Property

        Public Property Rule As String
            Get
                Return GetValue(RuleProperty)
            End Get
            Set(value As String)
                SetValue(RuleProperty, value)
            End Set
        End Property

        Public Property Abbr As String
            Get
                Return GetValue(AbbrProperty)
            End Get
            Set(value As String)
                SetValue(AbbrProperty, value)
            End Set
        End Property

        Public Property Number As String
            Get
                Return GetValue(NumberProperty)
            End Get
            Set(value As String)
                SetValue(NumberProperty, value)
            End Set
        End Property

        Public Property IncludeAllOptSets As Boolean
            Get
                Return GetValue(IncludeAllOptSetsProperty)
            End Get
            Set(value As Boolean)
                SetValue(IncludeAllOptSetsProperty, value)
            End Set
        End Property

        Public Property CheckedFromPackages As ObservableCollection(Of OptPackage)
            Get
                Return GetValue(CheckedFromPackagesProperty)
            End Get
            Set(value As ObservableCollection(Of OptPackage))
                SetValue(CheckedFromPackagesProperty, value)
            End Set
        End Property
#End Region


    End Class
End Namespace
