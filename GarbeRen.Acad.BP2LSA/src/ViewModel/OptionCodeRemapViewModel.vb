' Backs a dialog where the user gives each old option code a new code, optionally choosing from
' codes read out of a reference XML file. The constructor creates one OptionCodeMapping row per
' old code. Browse loads the chosen file's codes into ReferenceCodes. OK is enabled only while
' ValidateMappings returns no message, and it closes the window with DialogResult True. The caller
' then reads BuildMappingDictionary to get only the rows that actually rename a code.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data.SqlTypes
Imports System.Windows.Forms
Imports GarbeRen.Common
Imports System.Windows

Imports GarbeRen.Acad.BP2LSA.DI
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Common.Models
Imports GarbeRen.Acad.BP2LSA.Models
Imports GarbeRen.Logging

Namespace ViewModel
	Public Class OptionCodeRemapViewModel
		Inherits DependencyObject

		Private ReadOnly _dialog As Window
		Private ReadOnly _messageBoxService As IMessageBoxService

		''' <summary>
		''' Dependency properties give WPF bindings change notification. ValidationMessage defaults
		''' to Nothing, which the OK command reads as valid.
		''' </summary>
		Public Shared ReadOnly MappingsProperty As DependencyProperty = DependencyProperty.Register("Mappings", GetType(ObservableCollection(Of OptionCodeMapping)), GetType(OptionCodeRemapViewModel))
		Public Shared ReadOnly ReferenceFilePathProperty As DependencyProperty = DependencyProperty.Register("ReferenceFilePath", GetType(String), GetType(OptionCodeRemapViewModel))
		Public Shared ReadOnly ReferenceCodesProperty As DependencyProperty = DependencyProperty.Register("ReferenceCodes", GetType(ObservableCollection(Of String)), GetType(OptionCodeRemapViewModel))
		Public Shared ReadOnly ValidationMessageProperty As DependencyProperty = DependencyProperty.Register("ValidationMessage", GetType(String), GetType(OptionCodeRemapViewModel), New PropertyMetadata(Nothing))

		Public Property Mappings As ObservableCollection(Of OptionCodeMapping)
			Get
				Return GetValue(MappingsProperty)
			End Get
			Set
				SetValue(MappingsProperty, Value)
			End Set
		End Property

		Public Property ReferenceFilePath As String
			Get
				Return GetValue(ReferenceFilePathProperty)
			End Get
			Set
				SetValue(ReferenceFilePathProperty, Value)
			End Set
		End Property

		Public Property ReferenceCodes As ObservableCollection(Of String)
			Get
				Return GetValue(ReferenceCodesProperty)
			End Get
			Set
				SetValue(ReferenceCodesProperty, Value)
			End Set
		End Property

		Public Property ValidationMessage As String
			Get
				Return GetValue(ValidationMessageProperty)
			End Get
			Set
				SetValue(ValidationMessageProperty, Value)
			End Set
		End Property

		''' <summary>
		''' The window reference is kept so the OK and Cancel commands can set its DialogResult and
		''' close it. Repeated old codes each get their own row.
		''' </summary>
		Public Sub New(dialog As Window, oldCodes As List(Of String), msgBoxService As IMessageBoxService)
			_dialog = dialog
			_messageBoxService = msgBoxService

			ReferenceFilePath = ""
			ReferenceCodes = New ObservableCollection(Of String)

			Mappings = New ObservableCollection(Of OptionCodeMapping)
			For Each c As String In oldCodes
				Mappings.Add(New OptionCodeMapping(c))
			Next
		End Sub

#Region "Browse Reference File Command"

		Public ReadOnly Property BrowseReferenceFileCommand As Input.ICommand
			Get
				' Each read builds a new RelayCommand, and the command keeps no state of its own.
				Return New RelayCommand(AddressOf BrowseReferenceFile_Execute, AddressOf BrowseReferenceFile_CanExecute)
			End Get
		End Property

		Private Function BrowseReferenceFile_CanExecute(obj As Object) As Boolean
			Return True
		End Function

		Public Sub BrowseReferenceFile_Execute(obj As Object)
			LogService._logger.LogDebug($"{NameOf(OptionCodeRemapViewModel)}.{NameOf(BrowseReferenceFile_Execute)}", Nothing)

			Dim fd As New OpenFileDialog
			fd.Title = "Select a Reference garberen.xml File"
			fd.DefaultExt = "xml"
			fd.Filter = "XML File|*.xml"

			Dim result As DialogResult = fd.ShowDialog

			' A cancelled file dialog leaves the current path and reference codes unchanged.
			If result = DialogResult.OK Then
				ReferenceFilePath = fd.FileName
				LoadReferenceCodes(ReferenceFilePath)
			End If
		End Sub

#End Region

#Region "OK Command"

		Public ReadOnly Property OkCommand As Input.ICommand
			Get
				Return New RelayCommand(AddressOf OkCommand_Execute, AddressOf OkCommand_CanExecute)
			End Get
		End Property

		Private Function OkCommand_CanExecute(obj As Object) As Boolean
			' Setting ValidationMessage here refreshes the bound message each time WPF re-queries
			' whether OK can run.
			ValidationMessage = ValidateMappings()
			Return ValidationMessage Is Nothing
		End Function

		Private Sub OkCommand_Execute(obj As Object)
			LogService._logger.LogDebug($"{NameOf(OptionCodeRemapViewModel)}.{NameOf(OkCommand_Execute)}", Nothing)

			_dialog.DialogResult = True
			_dialog.Close()
		End Sub

#End Region

#Region "Cancel Command"
		Public ReadOnly Property CancelCommand As Input.ICommand
			Get
				Return New RelayCommand(AddressOf CancelCommand_Execute, AddressOf CancelCommand_CanExecute)
			End Get
		End Property

		Private Function CancelCommand_CanExecute(obj As Object) As Boolean
			Return True
		End Function

		Private Sub CancelCommand_Execute(obj As Object)
			LogService._logger.LogDebug($"{NameOf(OptionCodeRemapViewModel)}.{NameOf(CancelCommand_Execute)}", Nothing)

			_dialog.DialogResult = False
			_dialog.Close()
		End Sub

#End Region

		Public Sub LoadReferenceCodes(filePath As String)
			LogService._logger.LogDebug($"{NameOf(OptionCodeRemapViewModel)}.{NameOf(LoadReferenceCodes)}", Nothing)

			' The list is replaced before reading, so a failed or empty load leaves an empty list
			' rather than the previous file's codes.
			ReferenceCodes = New ObservableCollection(Of String)
			Try
				Dim codes As ObservableCollection(Of OptSel) = GarbeRenXml.GetOptSels(filePath, False)
				If codes IsNot Nothing Then
					For Each s As OptSel In codes
						' Blank codes are skipped, but repeated codes are all added.
						If Not String.IsNullOrEmpty(s.Code) Then
							ReferenceCodes.Add(s.Code)
						End If
					Next
				End If
			Catch ex As Exception
				' Load errors are shown to the user and logged but not rethrown, so browsing never
				' propagates an exception.
				_messageBoxService.Show($"Error loading reference file: {ex.Message}", "BP2LSA", MessageBoxButtons.OK)
				LogService._logger.LogWarning($"Error loading reference codes from {filePath}: {ex.Message}", Nothing)
			End Try
		End Sub

		Public Function BuildMappingDictionary() As Dictionary(Of String, String)
			' Keys ignore case, so old codes differing only by case share one entry and the later
			' row wins.
			Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

			For Each m As OptionCodeMapping In Mappings
				' The comparison with the old code is case-sensitive. For old "A1", a new " A1 "
				' trims to "A1" and is skipped, while " a1 " trims to "a1" and is kept as a
				' rename. A blank new code means no change.
				If Not String.IsNullOrEmpty(m.NewCode) AndAlso m.NewCode.Trim() <> m.OldCode Then
					d(m.OldCode) = m.NewCode.Trim()
				End If
			Next

			Return d
		End Function

		Public Function ValidateMappings() As String
			LogService._logger.LogDebug($"{NameOf(OptionCodeRemapViewModel)}.{NameOf(ValidateMappings)}", Nothing)

			Dim nc As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

			For Each m As OptionCodeMapping In Mappings

				Dim s As String = m.NewCode
				If String.IsNullOrEmpty(s) Then Continue For

				Dim t As String = s.Trim()

				' The untrimmed text is tested, so " X1" is rejected even though its trimmed form
				' has no spaces.
				If s.Contains(" ") Then Return "Code cannot contain spaces."
				Dim u As String = t.ToUpperInvariant()
				' Reserved words are matched case-insensitively, so "mirror" is rejected too.
				If u = "MIRROR" OrElse u = "NEVER" OrElse u = "ALWAYS" Then
					Return "ALWAYS/NEVER/MIRROR cannot be created."
				End If
				' New codes are compared case-insensitively, so "ab" and then "AB" fails on the
				' second. Only the first failing row's message is returned.
				If nc.Contains(t) Then Return $"Code '{t}' already exists."
				nc.Add(t)
			Next

			' Nothing signals that every mapping is valid.
			Return Nothing
		End Function

	End Class
End Namespace
