Public Class OptGroupHelper

#Region "Create"

    ''' <summary>
    ''' Sort, Name, Rule, MultiSel, RequireSel and the OptSels element must exist, because their
    ''' values are read without a check. Code, Prefix, Elevations and FloorsFoundations are
    ''' optional.
    ''' </summary>
    Public Shared Function CreateOptGroupFromXElement(xelem As XElement, Optional SelList As List(Of Models.OptSel) = Nothing) As Models.OptGroup
        '/ ADD OPTGROUP TO DEFAULT OPTGROUP LIST
        Dim og As New Models.OptGroup(xelem.Attribute("Sort").Value, xelem.Attribute("Name").Value, xelem.Attribute("Rule").Value, CBool(xelem.Attribute("MultiSel").Value), CBool(xelem.Attribute("RequireSel").Value), Nothing, False, "", False, False)
        Dim attrCode = xelem.Attribute("Code")
        If attrCode IsNot Nothing Then og.Code = attrCode.Value
        If xelem.Attribute("Prefix") IsNot Nothing Then og.Prefix = CStr(xelem.Attribute("Prefix"))
        If xelem.Attribute("Elevations") IsNot Nothing Then og.Elevations = CBool(xelem.Attribute("Elevations"))
        If xelem.Attribute("FloorsFoundations") IsNot Nothing Then og.FloorsFoundations = CBool(xelem.Attribute("FloorsFoundations"))

        '/ ADD OPTSELS TO DEFAULT OPTGROUP
        Dim tmpOptSels As New ObjectModel.ObservableCollection(Of Models.OptSel)
        ' Choices are processed in Code order. This sets their order in the collection and which
        ' default wins.
        For Each xOptSel In xelem.Element("OptSels").Elements.OrderBy(Function(xOS) xOS.Attribute("Code").Value)
            Dim tmpOS As New Models.OptSel(xOptSel.Attribute("Code").Value, xOptSel.Attribute("Name").Value, xOptSel.Attribute("Rule").Value, xOptSel.Attribute("Abbr").Value, CBool(xOptSel.Attribute("IsDefault").Value), og, False, "")
            If xOptSel.Attribute("IncludeAllOptSets") IsNot Nothing Then tmpOS.IncludeAllOptSets = CBool(xOptSel.Attribute("IncludeAllOptSets"))
            If xOptSel.Attribute("Number") IsNot Nothing Then tmpOS.Number = CStr(xOptSel.Attribute("Number"))

            '/ SET DEFAULT SEL ON OPTION GROUP
            If og.RequireSel AndAlso tmpOS.IsDefault Then
                ' If several choices are marked default, the last one in Code order becomes
                ' DefaultSel. When RequireSel is false, DefaultSel stays Nothing.
                og.DefaultSel = tmpOS
            End If

            '/ MARK OS AS SELECTED
            If SelList IsNot Nothing Then
                ' A choice counts as selected when any entry in SelList has the same Code.
                Dim tmpSel = From tmpOS1 In SelList
                                            Where tmpOS1.Code = tmpOS.Code
                If tmpSel.Count > 0 Then
                    tmpOS.IsSelected = True
                End If
            End If

            '/ ADD OPTSELS TO OPTSELS
            tmpOptSels.Add(tmpOS)
        Next

        '/ RETURN OPTIONGROUPS
        og.OptSels = tmpOptSels
        Return og
    End Function

#End Region

#Region "OptionLink"

    Public Shared Function GetOptGroupsFromOptionLink(optLink As Models.OptionLink, sourceOptGroups As IEnumerable(Of Models.OptGroup), Optional SelList As List(Of Models.OptSel) = Nothing) As List(Of Models.OptGroup)
        ' A missing link gives an empty result rather than an error.
        If optLink Is Nothing Then Return New List(Of Models.OptGroup)

        '/ CREATE A COLLECTION TO REFERENCE
        Dim optGroupsComp As New List(Of Models.OptGroup)(sourceOptGroups)
        '/ CREATE A COLLECTION TO RETURN
        Dim optGroupsToReturn As New List(Of Models.OptGroup)

        '/ LOOP THROUGH EACH OPTGROUP
        For Each og In optLink.OptGroups
            Dim isDuplicate As Boolean = False

            '/ FIND THE OPTGROUP IF IT IS ALREADY IN THE REGISTER,
            '/ OR CREATE A NEW OPTGROUP
            Dim tmpOG As Models.OptGroup = FindOrCreateOptGroup(og, optLink, optGroupsComp, isDuplicate)

            '/ LOOP THROUGH EACH OPTSEL
            For Each os In og.OptSels
                '/ ADD THE OPTSEL TO THE OPTGROUP UNLESS IT IS A DUPLICATE
                AddOptSelToOptGroup(os, tmpOG, optLink, optGroupsComp, SelList)
            Next

            '/ IF OPTGROUP IS NOT A DUPLICATE, AND THERE ARE OPTSELS,
            '/ ADD TO COLLECTION
            If isDuplicate = False AndAlso tmpOG.OptSels.Count > 0 Then
                ' Registering the group here makes later groups in this link with the same code or
                ' name merge into it. It also makes its choices count as duplicates.
                optGroupsComp.Add(tmpOG)
                optGroupsToReturn.Add(tmpOG)
            End If
        Next

        '/ RETURN THE COLLECTION
        Return optGroupsToReturn
    End Function

    ''' <summary>
    ''' An existing group is matched by Code before Name, and both comparisons ignore case. A match
    ''' sets isDuplicate, so the caller neither re-adds the group nor returns it. The group's new
    ''' choices are still merged into that existing object.
    ''' </summary>
    Private Shared Function FindOrCreateOptGroup(ogLink As Models.OptGroup, optLink As Models.OptionLink, optGroups As List(Of Models.OptGroup), ByRef isDuplicate As Boolean) As Models.OptGroup
        '/ FIND THE OPTGROUP IF IT IS ALREADY IN THE REGISTER
        Dim ogRegOG = From ogTmp In optGroups
                                Where ogTmp.Name.ToLower = ogLink.Name.ToLower
        Dim ogRegOGCode = From ogTmp In optGroups
                                    Where ogTmp.Code.Length > 0 AndAlso ogTmp.Code.ToLower = ogLink.Code.ToLower
        Dim tmpOG As Models.OptGroup
        If ogRegOGCode.Count > 0 Then
            '/ USE EXISTING OPTION GROUP (WITH SAME CODE)
            tmpOG = ogRegOGCode(0)
            '/ SET DUPLICATE FLAG TO TRUE
            isDuplicate = True
        ElseIf ogRegOG.Count > 0 Then
            '/ USE EXISTING OPTION GROUP (WITH SAME NAME)
            tmpOG = ogRegOG(0)
            '/ SET DUPLICATE FLAG TO TRUE
            isDuplicate = True
        Else
            '/ CREATE NEW OPTION GROUP
            tmpOG = New Models.OptGroup(ogLink.Sort, ogLink.Name, ogLink.Rule, ogLink.MultiSel, ogLink.RequireSel, ogLink.DefaultSel, False, "", False, False)
            tmpOG.Code = ogLink.Code
            ' The link rule is ORed in front of the group's own rule. For example, link rule "A"
            ' and group rule "B" give "A OR B".
            If String.IsNullOrEmpty(optLink.Rule) = False Then
                If String.IsNullOrEmpty(tmpOG.Rule) Then
                    tmpOG.Rule = optLink.Rule
                Else
                    tmpOG.Rule = optLink.Rule & " OR " & tmpOG.Rule
                End If
            End If
            ' IsLinked decides how AddOptSelToOptGroup treats each choice. Choices in new linked
            ' groups keep IsDefault and skip the link rule, because the group already carries it.
            tmpOG.IsLinked = True
            '/ SET DUPLICATE FLAG TO FALSE
            isDuplicate = False

            Return tmpOG
        End If

        Return tmpOG
    End Function

    Private Shared Sub AddOptSelToOptGroup(osLink As Models.OptSel, og As Models.OptGroup, optLink As Models.OptionLink, optGroups As IEnumerable(Of Models.OptGroup), Optional selList As List(Of Models.OptSel) = Nothing)
        '/ IF OPTSEL IS DUPLICATE, RETURN
        Dim isDuplicate As Boolean = IsDuplicatedOptSel(osLink, optGroups)
        If isDuplicate Then
            Return
        End If

        '/ ASSIGN THE OPTSEL TO THE OPTGROUP
        osLink.OptGroup = og
        '/ VERIFY THAT THE DEFAULT SEL IS CORRECTLY SET
        If Not og.IsLinked AndAlso osLink.IsDefault Then
            ' A choice merged into an existing group must not change which choice is that group's
            ' default.
            osLink.IsDefault = False
        End If

        '/ ADD rule from OPTIONLINKS TO OPTSEL.RULE
        If String.IsNullOrEmpty(optLink.Rule) = False AndAlso osLink.OptGroup.IsLinked = False Then
            ' Choices merged into existing groups take the link rule themselves, ORed in front of
            ' their own.
            If String.IsNullOrEmpty(osLink.Rule) Then
                osLink.Rule = optLink.Rule
            Else
                osLink.Rule = optLink.Rule & " OR " & osLink.Rule
            End If
        End If

        '/ ADD OPTSELS TO OPTGROUP.OPTSELS COLLECTION
        og.OptSels.Add(osLink)

        '/ MARK OS AS SELECTED
        If selList IsNot Nothing Then
            Dim tmpSel = From tmpOS1 In selList
                                                            Where tmpOS1.Code = osLink.Code
            If tmpSel.Count > 0 Then
                osLink.IsSelected = True
            End If
        End If
    End Sub

    Private Shared Function IsDuplicatedOptSel(optSel As Models.OptSel, optGroups As IEnumerable(Of Models.OptGroup)) As Boolean
        If optSel Is Nothing OrElse optGroups Is Nothing Then Return False

        '/ LOOP THROUGH EACH OPTGROUP IN THE COLLECTION
        For Each optGroup In optGroups
            ' A choice whose Code equals any group's Code also counts as a duplicate.
            If String.IsNullOrEmpty(optGroup.Code) = False AndAlso optGroup.Code.ToLower = optSel.Code.ToLower Then
                Return True
            End If

            '/ FIND OPTSEL IN OPTGROUP
            Dim osLinq = From osTmp In optGroup.OptSels
                                Where osTmp.Code.ToLower = optSel.Code.ToLower
            '/ IF OPTSEL HAS BEEN FOUND, RETURN TRUE
            If osLinq.Count > 0 Then
                Return True
            End If
        Next

        '/ IF OPTSEL IS NOT FOUND, RETURN FALSE
        Return False
    End Function

#End Region

End Class
