' OptRule holds a rule expression as an ordered, observable list of RulePart tokens (operators,
' negation, parentheses and option selections), kept in a WPF dependency property so bindings see
' the list being replaced. The two constructors split a rule string into parts and look up each
' code through GarbeRenXml, first as an option selection and then as an option group, using either
' a spec file path or an XDocument that is already loaded. GetRuleString joins the parts back into
' text, with upper-case keywords and the codes returned by the lookups. The two ValidRule
' overloads run the same checks against the same two sources and return the first offending part,
' or Nothing when the rule passes.
Imports System.Windows
Imports System.Collections.ObjectModel
Imports System.Xml.Linq

Namespace Models
    Public Class OptRule
        Inherits DependencyObject

        ''' <summary>
        ''' The property is registered without metadata, so its default is Nothing. Both
        ''' constructors assign a new collection, and every method reads Parts without a null check,
        ''' so setting Parts to Nothing makes them throw.
        ''' </summary>
        Public Shared PartsProperty As DependencyProperty = DependencyProperty.Register("Parts", GetType(ObservableCollection(Of RulePart)), GetType(OptRule))
        Public Property Parts() As ObservableCollection(Of RulePart)
            Get
                ' GetValue returns Object, so this return relies on Visual Basic converting it
                ' implicitly to the collection type.
                Return GetValue(PartsProperty)
            End Get
            Set(ByVal value As ObservableCollection(Of RulePart))
                SetValue(PartsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Joins each part's DisplayText with a single space between neighbours, and returns "" for
        ''' an empty Parts. For example, the parts NOT, (, A, OR, B, ) give "NOT ( A OR B )", which
        ''' the string constructors split back into the same six tokens.
        ''' </summary>
        Public Function GetRuleString() As String
            Dim rtn As String = ""
            ' The counter only serves to skip the separator before the first part.
            Dim partcnt As Integer = 1
            For Each part As RulePart In Parts
                If (partcnt > 1) Then
                    rtn &= " "
                End If
                rtn &= part.DisplayText
                partcnt += 1
            Next
            Return rtn
        End Function

        ''' <summary>
        ''' Returns the first part that breaks the rule, or Nothing when none does. The checks run
        ''' in a fixed order: unknown codes, repeated part types, disallowed successors, paren
        ''' totals and nesting, then the first and last part. Reordering them changes which part is
        ''' reported.
        ''' </summary>
        Public Function ValidRule(lspecfile As String) As RulePart
            ' An empty rule counts as valid. A rule that has parts but no selection among them is
            ' rejected at its first part by the Else branch below.
            If (Parts.Count < 1) Then
                Return Nothing
            End If

            ' The keywords ALWAYS, NEVER and MIRROR pass without a lookup. Any other code passes
            ' only if it is found as an option selection or as an option group in the spec file.
            Dim optsels As List(Of RulePart) = Parts.Where(Function(prt) prt.PartType = RulePart.RulePartType.OptSel).ToList()
            If (optsels.Count > 0) Then
                For Each selpart As RulePart In optsels
                    ' Lower-casing the code makes the keyword match ignore case, matching how the
                    ' constructors recognise these keywords.
                    If (selpart.OptSel.Code.ToLower() <> "always" AndAlso selpart.OptSel.Code.ToLower() <> "never" AndAlso selpart.OptSel.Code.ToLower() <> "mirror") Then
                        If (GarbeRenXml.GetOptSel(lspecfile, New OptSel(selpart.OptSel.Code), True) Is Nothing AndAlso GarbeRenXml.GetOptGroupByCode(lspecfile, selpart.OptSel.Code, True) Is Nothing) Then
                            Return selpart
                        End If
                    End If
                Next
            Else
                ' For example, the rule "AND" or "( )" has no selection, so its first part is
                ' returned.
                Return Parts(0)
            End If

            ' Two neighbouring parts of the same type, other than parentheses, are rejected at the
            ' second one. "A B" returns B and "NOT NOT A" returns the second NOT, while "( ( A )
            ' )" passes this check.
            Dim lastpart As RulePart = Nothing
            For Each part As RulePart In Parts
                If (Not lastpart Is Nothing AndAlso lastpart.PartType <> RulePart.RulePartType.OpenParen AndAlso lastpart.PartType <> RulePart.RulePartType.CloseParen AndAlso lastpart.PartType = part.PartType) Then
                    Return part
                End If
                lastpart = part
            Next

            ' Allowed successors: after "(" only "(", NOT or a selection; after ")" only ")" or an
            ' operator; after NOT only "(" or a selection; after an operator only "(", NOT or a
            ' selection; after a selection only ")" or an operator. "A AND )" returns the ")".
            lastpart = Nothing
            For Each part As RulePart In Parts
                If (Not lastpart Is Nothing) Then
                    If (lastpart.PartType = RulePart.RulePartType.OpenParen) Then
                        If (part.PartType <> RulePart.RulePartType.OpenParen AndAlso part.PartType <> RulePart.RulePartType.Neg AndAlso part.PartType <> RulePart.RulePartType.OptSel) Then
                            Return part
                        End If
                    ElseIf (lastpart.PartType = RulePart.RulePartType.CloseParen) Then
                        If (part.PartType <> RulePart.RulePartType.CloseParen AndAlso part.PartType <> RulePart.RulePartType.Oper) Then
                            Return part
                        End If
                    ElseIf (lastpart.PartType = RulePart.RulePartType.Neg) Then
                        If (part.PartType <> RulePart.RulePartType.OpenParen AndAlso part.PartType <> RulePart.RulePartType.OptSel) Then
                            Return part
                        End If
                    ElseIf (lastpart.PartType = RulePart.RulePartType.Oper) Then
                        If (part.PartType <> RulePart.RulePartType.OpenParen AndAlso part.PartType <> RulePart.RulePartType.OptSel AndAlso part.PartType <> RulePart.RulePartType.Neg) Then
                            Return part
                        End If
                    ElseIf (lastpart.PartType = RulePart.RulePartType.OptSel) Then
                        If (part.PartType <> RulePart.RulePartType.CloseParen AndAlso part.PartType <> RulePart.RulePartType.Oper) Then
                            Return part
                        End If
                    End If
                End If
                lastpart = part
            Next

            ' When the totals differ, the first "(" is returned whenever any exists, even if the
            ' surplus is of ")". "( A ) )" returns the first "(", and the first ")" is returned
            ' only when the rule has no "(" at all.
            Dim openparens As List(Of RulePart) = Parts.Where(Function(prt) prt.PartType = RulePart.RulePartType.OpenParen).ToList()
            Dim closeparens As List(Of RulePart) = Parts.Where(Function(prt) prt.PartType = RulePart.RulePartType.CloseParen).ToList()
            If (openparens.Count <> closeparens.Count) Then
                If (openparens.Count > 0) Then
                    Return openparens(0)
                Else
                    Return closeparens(0)
                End If
            End If

            ' With equal totals, a ")" that comes before its matching "(" is returned, as in
            ' "A ) OR ( B".
            Dim depth As Integer = 0
            For Each part As RulePart In Parts
                ' The depth goes up by one at "(" and down by one at ")"; other parts leave it
                ' unchanged.
                depth += If(part.PartType = RulePart.RulePartType.OpenParen, 1, If(part.PartType = RulePart.RulePartType.CloseParen, -1, 0))
                If (depth < 0) Then
                    Return part
                End If
            Next

            ' A leading operator passes every earlier check, since an operator may be followed by
            ' a selection. "AND A" is therefore caught only here, at its first part.
            Dim firstpart As RulePart = Parts(0)
            If (firstpart.PartType <> RulePart.RulePartType.Neg AndAlso firstpart.PartType <> RulePart.RulePartType.OpenParen AndAlso firstpart.PartType <> RulePart.RulePartType.OptSel) Then
                Return firstpart
            End If

            ' A trailing operator or NOT passes the successor check because nothing follows it. "A
            ' AND" returns AND and "A AND NOT" returns NOT.
            Dim lastpart2 As RulePart = Parts(Parts.Count - 1)
            If (lastpart2.PartType <> RulePart.RulePartType.OptSel AndAlso lastpart2.PartType <> RulePart.RulePartType.CloseParen) Then
                Return lastpart2
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Runs the same checks in the same order as the spec file overload, but looks codes up in
        ''' a loaded XDocument. The duplicate check here nests its condition differently but gives
        ''' the same result, so a change to either overload needs the same change in the other.
        ''' </summary>
        Public Function ValidRule(xdoc As XDocument) As RulePart
            If (Parts.Count < 1) Then
                Return Nothing
            End If

            Dim optsels As List(Of RulePart) = Parts.Where(Function(prt) prt.PartType = RulePart.RulePartType.OptSel).ToList()
            If (optsels.Count > 0) Then
                For Each selpart As RulePart In optsels
                    If (selpart.OptSel.Code.ToLower() <> "always" AndAlso selpart.OptSel.Code.ToLower() <> "never" AndAlso selpart.OptSel.Code.ToLower() <> "mirror") Then
                        If (GarbeRenXml.GetOptSel(xdoc, New OptSel(selpart.OptSel.Code), True) Is Nothing AndAlso GarbeRenXml.GetOptGroupByCode(xdoc, selpart.OptSel.Code, True) Is Nothing) Then
                            Return selpart
                        End If
                    End If
                Next
            Else
                Return Parts(0)
            End If

            Dim lastpart As RulePart = Nothing
            For Each part As RulePart In Parts
                If (Not lastpart Is Nothing AndAlso lastpart.PartType <> RulePart.RulePartType.OpenParen AndAlso lastpart.PartType <> RulePart.RulePartType.CloseParen) Then
                    If (lastpart.PartType = part.PartType) Then
                        Return part
                    End If
                End If
                lastpart = part
            Next

            lastpart = Nothing
            For Each part As RulePart In Parts
                If (Not lastpart Is Nothing) Then
                    If (lastpart.PartType = RulePart.RulePartType.OpenParen) Then
                        If (part.PartType <> RulePart.RulePartType.OpenParen AndAlso part.PartType <> RulePart.RulePartType.Neg AndAlso part.PartType <> RulePart.RulePartType.OptSel) Then
                            Return part
                        End If
                    ElseIf (lastpart.PartType = RulePart.RulePartType.CloseParen) Then
                        If (part.PartType <> RulePart.RulePartType.CloseParen AndAlso part.PartType <> RulePart.RulePartType.Oper) Then
                            Return part
                        End If
                    ElseIf (lastpart.PartType = RulePart.RulePartType.Neg) Then
                        If (part.PartType <> RulePart.RulePartType.OpenParen AndAlso part.PartType <> RulePart.RulePartType.OptSel) Then
                            Return part
                        End If
                    ElseIf (lastpart.PartType = RulePart.RulePartType.Oper) Then
                        If (part.PartType <> RulePart.RulePartType.OpenParen AndAlso part.PartType <> RulePart.RulePartType.OptSel AndAlso part.PartType <> RulePart.RulePartType.Neg) Then
                            Return part
                        End If
                    ElseIf (lastpart.PartType = RulePart.RulePartType.OptSel) Then
                        If (part.PartType <> RulePart.RulePartType.CloseParen AndAlso part.PartType <> RulePart.RulePartType.Oper) Then
                            Return part
                        End If
                    End If
                End If
                lastpart = part
            Next

            Dim openparens As List(Of RulePart) = Parts.Where(Function(prt) prt.PartType = RulePart.RulePartType.OpenParen).ToList()
            Dim closeparens As List(Of RulePart) = Parts.Where(Function(prt) prt.PartType = RulePart.RulePartType.CloseParen).ToList()
            If (openparens.Count <> closeparens.Count) Then
                If (openparens.Count > 0) Then
                    Return openparens(0)
                Else
                    Return closeparens(0)
                End If
            End If

            ' With equal totals, a ")" that comes before its matching "(" is returned, as in
            ' "A ) OR ( B".
            Dim depth As Integer = 0
            For Each part As RulePart In Parts
                depth += If(part.PartType = RulePart.RulePartType.OpenParen, 1, If(part.PartType = RulePart.RulePartType.CloseParen, -1, 0))
                If (depth < 0) Then
                    Return part
                End If
            Next

            Dim firstpart As RulePart = Parts(0)
            If (firstpart.PartType <> RulePart.RulePartType.Neg AndAlso firstpart.PartType <> RulePart.RulePartType.OpenParen AndAlso firstpart.PartType <> RulePart.RulePartType.OptSel) Then
                Return firstpart
            End If

            Dim lastpart2 As RulePart = Parts(Parts.Count - 1)
            If (lastpart2.PartType <> RulePart.RulePartType.OptSel AndAlso lastpart2.PartType <> RulePart.RulePartType.CloseParen) Then
                Return lastpart2
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Creates an empty rule, which ValidRule accepts and GetRuleString shows as "".
        ''' </summary>
        Public Sub New()
            Me.Parts = New ObservableCollection(Of RulePart)
        End Sub

        ''' <summary>
        ''' Tokens are sorted without regard to case: "and" and "or" become operators, "not" or "!"
        ''' becomes negation, an exact "(" or ")" becomes a parenthesis, the three keywords become
        ''' upper-case selections, and anything else becomes a selection code. A rule that is
        ''' Nothing, empty or only whitespace leaves Parts empty.
        ''' </summary>
        Public Sub New(lspecFile As String, rule As String)
            Me.Parts = New ObservableCollection(Of RulePart)
            If (Not String.IsNullOrEmpty(rule)) Then
                rule = rule.Trim()
                ' Split breaks on each whitespace character, dropping the empty parts of runs of
                ' spaces, so parentheses and operators must stand apart from codes.
                ' "NOT ( A OR B )" gives six parts, but "(A" stays one token and is looked up as a code.
                Dim ruleparts As String() = rule.Split(New Char() {}, StringSplitOptions.RemoveEmptyEntries)
                For Each token As String In ruleparts
                    Dim part As RulePart = New RulePart()
                    ' Operators and NOT are stored with fixed upper-case text, so "and", "And" and
                    ' "AND" all show as "AND".
                    If (token.ToLower() = "and" OrElse token.ToLower() = "or") Then
                        part.PartType = RulePart.RulePartType.Oper
                        If (token.ToLower() = "and") Then
                            part.DisplayText = "AND"
                        ElseIf (token.ToLower() = "or") Then
                            part.DisplayText = "OR"
                        End If
                    ElseIf (token.ToLower() = "not" OrElse token = "!") Then
                        part.PartType = RulePart.RulePartType.Neg
                        part.DisplayText = "NOT"
                    ElseIf (token = "(") Then
                        part.PartType = RulePart.RulePartType.OpenParen
                        part.DisplayText = "("
                    ElseIf (token = ")") Then
                        part.PartType = RulePart.RulePartType.CloseParen
                        part.DisplayText = ")"
                    ElseIf (token.ToLower() = "always" OrElse token.ToLower() = "never" OrElse token.ToLower() = "mirror") Then
                        part.PartType = RulePart.RulePartType.OptSel
                        Dim keywordsel As OptSel = New OptSel(token.ToUpper())
                        part.OptSel = New OptSel(token.ToUpper())
                        part.DisplayText = token.ToUpper()
                    Else
                        part.PartType = RulePart.RulePartType.OptSel
                        ' A selection found by the lookup is stored as the part's OptSel, and the
                        ' part shows that selection's Code instead of the token as typed. If
                        ' neither a selection nor a group is found, the token is kept unchanged,
                        ' and ValidRule later reports this part as unknown.
                        Dim foundsel As OptSel = GarbeRenXml.GetOptSel(lspecFile, New OptSel(token), True)
                        If (foundsel Is Nothing) Then
                            Dim foundgroup As OptGroup = GarbeRenXml.GetOptGroupByCode(lspecFile, token, True)
                            If (foundgroup Is Nothing) Then
                                part.OptSel = New OptSel(token)
                                part.DisplayText = token
                            Else
                                ' A matched group is stored as a new OptSel that carries only the
                                ' group's code, so the part looks like a selection and has the
                                ' same type either way.
                                part.OptSel = New OptSel(foundgroup.Code)
                                part.DisplayText = foundgroup.Code
                            End If
                        Else
                            part.OptSel = foundsel
                            part.DisplayText = foundsel.Code
                        End If
                    End If
                    Me.Parts.Add(part)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Splits the rule into parts in the same way as the spec file constructor, looking codes
        ''' up in a loaded XDocument; keep the two constructors matching.
        ''' </summary>
        Public Sub New(xdoc As XDocument, rule As String)
            Me.Parts = New ObservableCollection(Of RulePart)
            If (Not String.IsNullOrEmpty(rule)) Then
                rule = rule.Trim()
                ' This splits on whitespace and drops empty entries, as in the other constructor,
                ' so "(A" stays a single code token here too.
                Dim ruleparts As String() = rule.Split(New Char() {}, StringSplitOptions.RemoveEmptyEntries)
                For Each token As String In ruleparts
                    Dim part As RulePart = New RulePart()
                    If (token.ToLower() = "and" OrElse token.ToLower() = "or") Then
                        part.PartType = RulePart.RulePartType.Oper
                        If (token.ToLower() = "and") Then
                            part.DisplayText = "AND"
                        ElseIf (token.ToLower() = "or") Then
                            part.DisplayText = "OR"
                        End If
                    ElseIf (token.ToLower() = "not" OrElse token = "!") Then
                        part.PartType = RulePart.RulePartType.Neg
                        part.DisplayText = "NOT"
                    ElseIf (token = "(") Then
                        part.PartType = RulePart.RulePartType.OpenParen
                        part.DisplayText = "("
                    ElseIf (token = ")") Then
                        part.PartType = RulePart.RulePartType.CloseParen
                        part.DisplayText = ")"
                    ElseIf (token.ToLower() = "always" OrElse token.ToLower() = "never" OrElse token.ToLower() = "mirror") Then
                        part.PartType = RulePart.RulePartType.OptSel
                        Dim keywordsel As OptSel = New OptSel(token.ToUpper())
                        part.OptSel = New OptSel(token.ToUpper())
                        part.DisplayText = token.ToUpper()
                    Else
                        part.PartType = RulePart.RulePartType.OptSel
                        ' The lookup order is the same as in the other constructor: a selection
                        ' first, then a group, then the token is kept as typed.
                        Dim foundsel As OptSel = GarbeRenXml.GetOptSel(xdoc, New OptSel(token), True)
                        If (foundsel Is Nothing) Then
                            Dim foundgroup As OptGroup = GarbeRenXml.GetOptGroupByCode(xdoc, token, True)
                            If (foundgroup Is Nothing) Then
                                part.OptSel = New OptSel(token)
                                part.DisplayText = token
                            Else
                                part.OptSel = New OptSel(foundgroup.Code)
                                part.DisplayText = foundgroup.Code
                            End If
                        Else
                            part.OptSel = foundsel
                            part.DisplayText = foundsel.Code
                        End If
                    End If
                    Me.Parts.Add(part)
                Next
            End If
        End Sub

    End Class
End Namespace
