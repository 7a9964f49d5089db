' Models a named option set: a collection of OptSel entries identified by Code, plus selection,
' enabled and materials flags. Given the option groups, it derives a dotted code from
' abbreviations and a comma-separated name. It also copies its own membership onto the groups'
' IsSelected flags and looks itself up or compares by Code. ValidateOptSet checks each member's
' group rule and own rule against the whole set through OptionRule.SolveRule. Code matching is
' exact everywhere except ContainsOptSel, which ignores case.
Imports System.Collections.ObjectModel
Imports System.Windows

Namespace Models

    Public Class OptSet
        Inherits DependencyObject

#Region "Properties"

        Public Shared IsSelectedProperty As DependencyProperty = _
          DependencyProperty.Register("IsSelected", _
          GetType(Boolean), GetType(OptSet))

        Public Shared IsEnabledProperty As DependencyProperty = _
           DependencyProperty.Register("IsEnabled", _
           GetType(Boolean), GetType(OptSet))

        Public Shared CodeProperty As DependencyProperty = _
           DependencyProperty.Register("Code", _
           GetType(String), GetType(OptSet))

        Public Shared NameProperty As DependencyProperty = _
           DependencyProperty.Register("Name", _
           GetType(String), GetType(OptSet))

        Public Shared DescriptionProperty As DependencyProperty = _
          DependencyProperty.Register("Description", _
          GetType(String), GetType(OptSet))

        ''' <summary>
        ''' Members of the set. The lookups here compare only Code, so two entries with the same
        ''' Code are not told apart.
        ''' </summary>
        Public Shared OptSelsProperty As DependencyProperty = _
          DependencyProperty.Register("OptSels", _
          GetType(ObservableCollection(Of OptSel)), GetType(OptSet))

        Public Shared ForMaterialsProperty As DependencyProperty = _
           DependencyProperty.Register("ForMaterials", _
           GetType(Boolean), GetType(OptSet))

        Public Shared TempStringProperty As DependencyProperty = _
          DependencyProperty.Register("TempString", _
          GetType(String), GetType(OptSet))

#End Region

#Region "Public Methods"
        ''' <summary>
        ''' Appends every option that GarbeRenXml.GetExtraOptSels returns for path and this set,
        ''' without checking for Codes already in OptSels.
        ''' </summary>
        Public Sub AddExtraOptionSelectionAsGroupCode(path As String)
            Dim extraOptSels As List(Of OptSel) = GarbeRenXml.GetExtraOptSels(path, Me)

            For Each extraOptSel As OptSel In extraOptSels
                OptSels.Add(extraOptSel)
            Next
        End Sub


        ''' <summary>
        ''' Joins, in group order, the Abbr of each option from GetSelOpts(False) that has an
        ''' OptGroup, with "." between parts. Without listOfMissingAbbrs, options with an empty Abbr
        ''' are skipped; with it, each one adds "ND" and is recorded in the list. Example:
        ''' abbreviations "A", "", "C" give "A.C" without a list, and "A.ND.C" with one, with the
        ''' list then holding the middle option.
        ''' </summary>
        Public Function GetAutoCode(OptGroups As List(Of OptGroup), Optional listOfMissingAbbrs As List(Of OptSel) = Nothing) As String
            Dim mCode As String = ""
            For Each optGroup In OptGroups
                For Each optSel In optGroup.GetSelOpts(False)
                    If Not IsNothing(optSel.OptGroup) Then
                        If Not String.IsNullOrEmpty(mCode) Then
                            If Not String.IsNullOrEmpty(optSel.Abbr) Then
                                mCode += "." & optSel.Abbr
                            End If
                        Else
                            ' The first part gets no leading dot. If it is empty, mCode stays
                            ' empty, so the next non-empty Abbr also starts without a dot.
                            mCode += optSel.Abbr
                        End If

                        If listOfMissingAbbrs IsNot Nothing Then
                            If String.IsNullOrEmpty(optSel.Abbr) Then
                                ' A dot is added only if the code already has content, so a
                                ' missing first abbreviation yields "ND" with no leading dot.
                                If Not String.IsNullOrEmpty(mCode) Then
                                    mCode += "."
                                End If
                                mCode += "ND"
                                listOfMissingAbbrs.Add(optSel)
                            End If
                        End If
                    End If
                Next

            Next
            Return mCode
        End Function
        ''' <summary>
        ''' Joins the Name of each option from GetSelOpts(False) with ", ". Only options with an
        ''' OptGroup and a non-empty Abbr count, so the names line up with the parts GetAutoCode
        ''' emits when no missing list is given. Names "Red", "Large" with abbreviations "R", ""
        ''' give "Red".
        ''' </summary>
        Public Function GetAutoName(OptGroups As List(Of OptGroup)) As String
            Dim mName As String = ""
            For Each optGroup In OptGroups
                For Each optSel In optGroup.GetSelOpts(False)
                    If Not IsNothing(optSel.OptGroup) Then
                        If Not String.IsNullOrEmpty(optSel.Abbr) Then
                            If Not String.IsNullOrEmpty(mName) Then
                                If Not String.IsNullOrEmpty(optSel.Name) Then
                                    mName += ", " & optSel.Name
                                End If
                            Else
                                ' While the running name is empty, the Name is appended even if it
                                ' is empty, so the next name then starts the string without a
                                ' separator.
                                mName += optSel.Name
                            End If
                        End If
                    End If
                Next

            Next
            Return mName
        End Function

        ''' <summary>
        ''' Same join as GetAutoName but without the Abbr filter: "Red", "Large" with abbreviations
        ''' "R", "" give "Red, Large".
        ''' </summary>
        Public Function GetWizardAutoName(OptGroups As List(Of OptGroup)) As String
            Dim mName As String = ""
            For Each optGroup In OptGroups
                For Each optSel In optGroup.GetSelOpts(False)
                    If Not IsNothing(optSel.OptGroup) Then
                        If Not String.IsNullOrEmpty(mName) Then
                            If Not String.IsNullOrEmpty(optSel.Name) Then
                                mName += ", " & optSel.Name
                            End If
                        Else
                            mName += optSel.Name
                        End If
                    End If
                Next

            Next
            Return mName
        End Function

        ''' <summary>
        ''' Marks each option in the given groups as selected exactly when this set holds an entry
        ''' with the same Code, with case-sensitive matching, and deselects all others. Each option
        ''' also gets a fresh, empty CheckedFromPackages, which drops any packages recorded earlier.
        ''' The groups' options are changed in place.
        ''' </summary>
        Public Sub SelOptsFromGroups(ByRef OptGroups As ObservableCollection(Of OptGroup))
            For Each optGroup In OptGroups
                For Each optSel In optGroup.OptSels
                    optSel.CheckedFromPackages = New ObservableCollection(Of OptPackage)
                    'select and populate options not excluded by option set
                    Dim tmpOptSels = From tmpOS In OptSels
                                     Where tmpOS.Code = optSel.Code

                    If tmpOptSels.Count > 0 Then
                        optSel.IsSelected = True
                    Else
                        optSel.IsSelected = False
                    End If
                Next
            Next

        End Sub
        ''' <summary>
        ''' Returns the first OptSet in ostList whose Code equals this set's Code exactly, or
        ''' Nothing when none does.
        ''' </summary>
        Public Function GetOptSetFromList(ostList As List(Of OptSet)) As OptSet

            Dim os = From tmpOST As OptSet In ostList
                     Where tmpOST.Code = Code


            ' Any exception raised while reading the first match also becomes Nothing, so callers
            ' see a failure the same way as a missing match.
            Try
                Return os(0)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function


        ''' <summary>
        ''' Case-insensitive membership test on Code: "ab1" matches an entry "AB1". Both sides are
        ''' lowered using the current culture.
        ''' </summary>
        Public Function ContainsOptSel(cd As String) As Boolean
            Dim found = From os In OptSels
                        Where os.Code.ToLower = cd.ToLower

            If found.Count > 0 Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' True when both collections have the same count and every code in listOptSels appears in
        ''' OptSels; order does not matter. Counts are compared rather than distinct codes, so a
        ''' list "A", "A" against a set "A", "B" gives True.
        ''' </summary>
        Public Function HasOnlyOptions(listOptSels As List(Of OptSel)) As Boolean

            If OptSels.Count = listOptSels.Count Then

                For Each optSel In listOptSels
                    Dim tmpOS = From osTmp In OptSels
                                Where osTmp.Code = optSel.Code
                    If tmpOS.Count < 1 Then
                        Return False
                    End If
                Next
                Return True
            Else
                Return False

            End If
        End Function

        ''' <summary>
        ''' A member passes when it meets both its group's Rule and its own Rule, each solved by
        ''' OptionRule.SolveRule against the full member list. A member with no group, or with an
        ''' empty Rule, passes that part. The loop stops at the first failing member, and an empty
        ''' set is valid.
        ''' </summary>
        Public Function ValidateOptSet() As Boolean
            Dim optionsAreValid As Boolean = True


            For Each optsel In OptSels
                Dim groupDefIsValid = True
                Dim selDefIsValid = True
                If optsel.OptGroup IsNot Nothing AndAlso Not String.IsNullOrEmpty(optsel.OptGroup.Rule) Then
                    groupDefIsValid = OptionRule.SolveRule(OptSels.ToList, optsel.OptGroup.Rule)
                End If

                If Not String.IsNullOrEmpty(optsel.Rule) Then
                    selDefIsValid = OptionRule.SolveRule(OptSels.ToList, optsel.Rule)
                End If

                ' A failed group rule overrides the option's own result, so both must hold.
                Dim selIsValid = If(Not groupDefIsValid, False, selDefIsValid)

                If Not selIsValid Then
                    optionsAreValid = False
                    Exit For
                End If

            Next

            Return optionsAreValid
        End Function

#End Region

#Region "New"

        ''' <summary>
        ''' New sets start enabled, marked for materials and unselected, with empty texts and an
        ''' empty member collection.
        ''' </summary>
        Public Sub New()
            Code = ""
            Name = ""
            Description = ""
            TempString = ""
            OptSels = New ObservableCollection(Of OptSel)
            IsEnabled = True
            ForMaterials = True
        End Sub

        Public Sub New(cd As String, nm As String)
            Code = cd
            Name = nm
            Description = ""
            TempString = ""
            OptSels = New ObservableCollection(Of OptSel)
            IsEnabled = True
            ForMaterials = True
        End Sub
#End Region

#Region "Properties"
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

        Public Property Description As String
            Get
                Return GetValue(DescriptionProperty)
            End Get
            Set(value As String)
                SetValue(DescriptionProperty, value)
            End Set
        End Property

        Public Property OptSels As ObservableCollection(Of OptSel)
            Get
                Return GetValue(OptSelsProperty)
            End Get
            Set(value As ObservableCollection(Of OptSel))
                SetValue(OptSelsProperty, value)
            End Set
        End Property

        Public Property ForMaterials As Boolean
            Get
                Return GetValue(ForMaterialsProperty)
            End Get
            Set(value As Boolean)
                SetValue(ForMaterialsProperty, value)
            End Set
        End Property

        Public Property TempString As String
            Get
                Return GetValue(TempStringProperty)
            End Get
            Set(value As String)
                SetValue(TempStringProperty, value)
            End Set
        End Property

#End Region


    End Class

End Namespace
