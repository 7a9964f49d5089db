' Builds a read-only summary of one dispatched job from a DispatchNote and the job's XML file. All
' of the logic is in the constructor. It loads the job file once into an XDocument and writes the
' Output section and the note's flags into text blocks. It then fills ProjectDetailsSummary and
' SelectedOptions from the same document. Setting DataContext to the control itself lets the XAML
' bind to its three dependency properties.
Imports System.Windows
Imports GarbeRen.Common.Models
Imports System.Xml.Linq
Imports System.Collections.ObjectModel

Namespace Views
Public Class LotJobSummary

    ''' <summary>
    ''' Registered without metadata, so there is no default value and no change callback; the
    ''' constructor assigns it from its argument.
    ''' </summary>
    Public Shared ReadOnly DispatchNoteProperty As DependencyProperty = DependencyProperty.Register("DispatchNote", GetType(DispatchNote), GetType(LotJobSummary))
    Public Property DispatchNote As DispatchNote
        Get
            Return GetValue(DispatchNoteProperty)
        End Get
        Set(value As DispatchNote)
            SetValue(DispatchNoteProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ProjectDetailsSummaryProperty As DependencyProperty = DependencyProperty.Register("ProjectDetailsSummary", GetType(ObservableCollection(Of ProjectDetailsFile)), GetType(LotJobSummary))
    Public Property ProjectDetailsSummary As ObservableCollection(Of ProjectDetailsFile)
        Get
            Return GetValue(ProjectDetailsSummaryProperty)
        End Get
        Set(value As ObservableCollection(Of ProjectDetailsFile))
            SetValue(ProjectDetailsSummaryProperty, value)
        End Set
    End Property
    Public Shared ReadOnly SelectedOptionsProperty As DependencyProperty = DependencyProperty.Register("SelectedOptions", GetType(ObservableCollection(Of OptSel)), GetType(LotJobSummary))
    Public Property SelectedOptions As ObservableCollection(Of OptSel)
        Get
            Return GetValue(SelectedOptionsProperty)
        End Get
        Set(value As ObservableCollection(Of OptSel))
            SetValue(SelectedOptionsProperty, value)
        End Set
    End Property

    Public Sub New(dn As DispatchNote)
        InitializeComponent()

        DispatchNote = dn
        ' Built by plain concatenation with a backslash; it is used only for the option lookups at
        ' the end of the constructor.
        Dim xmlFile As String = dn.JobDirectory.FullName & "\garberen.xml"

        If dn.IsRevitJob Then
            tbPlatform.Text = "Revit"
        Else
            tbPlatform.Text = "AutoCAD"
        End If

        ' Loaded outside any Try, so a missing or unreadable job file throws out of the
        ' constructor instead of falling back to defaults.
        Dim _doc As XDocument = XDocument.Load(dn.JobFile.FullName)
        ' The three flags start False, and name and location start as the job's name and
        ' directory; these stay in effect when Output, or any of its child elements, is absent or
        ' empty.
        Dim dwf, dwfx, pdf As Boolean
        Dim oname As String = dn.JobName
        Dim oloc As String = dn.JobDirectory.FullName

        Try

            Dim root As XElement = _doc.Root.Element("Output")

            If Not root Is Nothing Then

                If Not root.Element("Name") Is Nothing Then
                    If Not String.IsNullOrEmpty(root.Element("Name").Value) Then
                        oname = root.Element("Name").Value
                    End If
                End If

                If Not root.Element("Location") Is Nothing Then
                    If Not String.IsNullOrEmpty(root.Element("Location").Value) Then
                        oloc = root.Element("Location").Value
                    End If
                End If

                If Not root.Element("DWF") Is Nothing Then
                    ' CBool throws on text it cannot convert, such as "yes". The Catch then resets
                    ' all five values, so one bad flag also discards a valid Name and Location.
                    dwf = CBool(root.Element("DWF").Value)
                End If

                If Not root.Element("DWFx") Is Nothing Then
                    dwfx = CBool(root.Element("DWFx").Value)
                End If

                If Not root.Element("PDF") Is Nothing Then
                    pdf = CBool(root.Element("PDF").Value)
                End If

            End If

        Catch ex As Exception
            dwf = False
            dwfx = False
            pdf = False
            oname = dn.JobName
            oloc = dn.JobDirectory.FullName
        End Try

        ' Joins the chosen formats, adding a separator only when something is already present. For
        ' example, dwf False, dwfx True and pdf True gives "DWFx" and then "DWFx, PDF".
        Dim ft As String = ""
        If dwf Then
            ft &= "DWF"
        End If
        If dwfx Then
            If String.IsNullOrEmpty(ft) Then
                ft &= "DWFx"
            Else
                ft &= ", DWFx"
            End If
        End If
        If pdf Then
            If String.IsNullOrEmpty(ft) Then
                ft &= "PDF"
            Else
                ft &= ", PDF"
            End If
        End If
        ' With no format chosen, folder and name also show "None", even if Output supplied a
        ' Location or Name.
        If String.IsNullOrEmpty(ft) Then
            tbOutputFolder.Text = "None"
            tbOutputName.Text = "None"
            tbOutputFormat.Text = "None"
        Else
            tbOutputFolder.Text = oloc
            tbOutputName.Text = oname
            tbOutputFormat.Text = ft
        End If


        ' Reuses ft with the same joining pattern for the export options; ExportXray is displayed
        ' as "Connect".
        ft = ""
        If dn.ExportFBX Then
            ft &= "FBX"
        End If
        If dn.ExportIFC Then
            If String.IsNullOrEmpty(ft) Then
                ft &= "IFC"
            Else
                ft &= ", IFC"
            End If
        End If
        If dn.ExportXray Then
            If String.IsNullOrEmpty(ft) Then
                ft &= "Connect"
            Else
                ft &= ", Connect"
            End If
        End If
        If dn.CloudModel Then
            If String.IsNullOrEmpty(ft) Then
                ft &= "Cloud Model"
            Else
                ft &= ", Cloud Model"
            End If
        End If
        If String.IsNullOrEmpty(ft) Then
            tbExportFiles.Text = "None"
        Else
            tbExportFiles.Text = ft
        End If

        If dn.MirrorPlan Then
            tbMirrorProject.Text = "Yes"
        Else
            tbMirrorProject.Text = "No"
        End If

        ' Only High shows "Yes"; every other priority value shows "No".
        If dn.JobPriority = JobPriority.High Then
            tbJobPriorityHigh.Text = "Yes"
        Else
            tbJobPriorityHigh.Text = "No"
        End If

        If dn.CollectDetails Then
            tbCollectDetails.Text = "Yes"
        Else
            tbCollectDetails.Text = "No"
        End If

        If String.IsNullOrEmpty(dn.NotifyEmailAddress) Then
            tbEmailRecipient.Text = "None"
        Else
            tbEmailRecipient.Text = dn.NotifyEmailAddress
        End If

        ' Assigned before parsing, so the bound list is empty rather than Nothing if parsing
        ' fails.
        ProjectDetailsSummary = New ObservableCollection(Of ProjectDetailsFile)

        ' Any missing element or attribute here (ProjectDetails, FileName, Category, Name or
        ' Value) raises an exception that the empty Catch swallows. Files already added stay in
        ' the list, and the rest are left out.
        Try
            If dn.IsRevitJob Then
                ' Revit layout: each child of ProjectDetails is one file carrying a FileName
                ' attribute, and that child's own children are its entries.
                For Each el In _doc.Root.Element("ProjectDetails").Elements()
                    Dim pdFile As New ProjectDetailsFile()
                    pdFile.FileName = el.Attribute("FileName").Value
                    For Each entry In el.Elements()
                        Dim rootCat = entry.Attribute("Category").Value
                        ' Category names are compared case-insensitively. For example, "General"
                        ' followed by "general" both go into the first category created, which
                        ' keeps its original casing.
                        Dim exists = pdFile.ProjectDetails.Where(Function(pdcTmp) pdcTmp.Name.ToLower() = rootCat.ToLower())
                        Dim category As ProjectDetailsCategory = Nothing
                        ' Entries with an empty Value are skipped, and a category is created only
                        ' with its first non-empty entry, so a category whose values are all empty
                        ' never appears.
                        If exists.Count > 0 Then
                            category = exists(0)
                            If Not String.IsNullOrEmpty(entry.Attribute("Value").Value) Then category.Entries.Add(New ProjectDetailsEntry(entry.Attribute("Name").Value, entry.Attribute("Value").Value))
                        Else
                            If Not String.IsNullOrEmpty(entry.Attribute("Value").Value) Then
                                category = New ProjectDetailsCategory(rootCat)
                                pdFile.ProjectDetails.Add(category)
                                category.Entries.Add(New ProjectDetailsEntry(entry.Attribute("Name").Value, entry.Attribute("Value").Value))
                            End If
                        End If
                    Next
                    ' Files that end up with no categories are not added to the summary.
                    If pdFile.ProjectDetails.Count > 0 Then
                        ProjectDetailsSummary.Add(pdFile)
                    End If
                Next
            Else
                ' Non-Revit layout: ProjectDetails' children are the entries themselves, and all
                ' of them are grouped into a single ProjectDetailsFile whose FileName is never
                ' set.
                Dim pdFile As New ProjectDetailsFile()
                For Each entry In _doc.Root.Element("ProjectDetails").Elements()
                    Dim rootCat = entry.Attribute("Category").Value
                    Dim exists = pdFile.ProjectDetails.Where(Function(pdcTmp) pdcTmp.Name.ToLower() = rootCat.ToLower())
                    Dim category As ProjectDetailsCategory = Nothing
                    If exists.Count > 0 Then
                        category = exists(0)
                        If Not String.IsNullOrEmpty(entry.Attribute("Value").Value) Then category.Entries.Add(New ProjectDetailsEntry(entry.Attribute("Name").Value, entry.Attribute("Value").Value))
                    Else
                        If Not String.IsNullOrEmpty(entry.Attribute("Value").Value) Then
                            category = New ProjectDetailsCategory(rootCat)
                            pdFile.ProjectDetails.Add(category)
                            category.Entries.Add(New ProjectDetailsEntry(entry.Attribute("Name").Value, entry.Attribute("Value").Value))
                        End If
                    End If
                Next
                If pdFile.ProjectDetails.Count > 0 Then
                    ProjectDetailsSummary.Add(pdFile)
                End If
            End If
        Catch ex As Exception

        End Try


        SelectedOptions = New ObservableCollection(Of OptSel)

        ' This loop is outside any Try, so a missing Options element throws out of the
        ' constructor. Each element's text becomes the name of a new OptSel, which is passed with
        ' an empty string and False as the lookup key.
        For Each opt In _doc.Root.Element("Options").Elements()
            ' Each option is looked up in garberen.xml in the job directory; options it returns
            ' Nothing for are not shown.
            Dim OptSel As OptSel = GarbeRen.Common.GarbeRenXml.GetOptSel(xmlFile, New GarbeRen.Common.Models.OptSel(opt.Value, "", False), True)
            If Not OptSel Is Nothing Then
                SelectedOptions.Add(OptSel)
            End If
        Next

        DataContext = Me
    End Sub
End Class
End Namespace
