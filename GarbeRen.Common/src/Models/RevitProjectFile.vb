' Holds one Revit model entry as a set of WPF dependency properties, so views can bind to its
' paths, names, rule, solve order and cloud identifiers and be notified of changes. Each CLR
' property is a thin wrapper around GetValue and SetValue on its registered property. Four setters
' also derive a second value: IsEnabled clears IsChecked, ProjectId and FolderId copy into their
' name properties, and a non-empty RevitModelGuid sets IsCloudModel. The constructors fill the
' strings with empty text and set the derived values through those same setters. As a
' DependencyObject, an instance may only be accessed from the thread that created it.
Imports System.ComponentModel
Imports System.Windows

Namespace Models
Public Class RevitProjectFile
	Inherits DependencyObject

	''' <summary>
	''' None of these registrations passes metadata, so an unset Boolean reads False and an unset
	''' String reads Nothing. The constructors overwrite most strings with empty text, but
	''' ProjectName and FolderName stay Nothing unless a non-empty id is given.
	''' </summary>
	Public Shared FileExistsProperty As DependencyProperty = _
		DependencyProperty.Register("FileExists", _
		GetType(Boolean), _
		GetType(RevitProjectFile))
	Public Shared IsSolvedFileOpenProperty As DependencyProperty = _
		DependencyProperty.Register("IsSolvedFileOpen", _
		GetType(Boolean), _
		GetType(RevitProjectFile))
	Public Shared IsCentralFileOpenProperty As DependencyProperty = _
		DependencyProperty.Register("IsCentralFileOpen", _
		GetType(Boolean), _
		GetType(RevitProjectFile))
	Public Shared SourceFilePathProperty As DependencyProperty = _
		DependencyProperty.Register("SourceFilePath", _
		GetType(String), _
		GetType(RevitProjectFile))
	Public Shared SolvedFilePathProperty As DependencyProperty = _
		DependencyProperty.Register("SolvedFilePath", _
		GetType(String), _
		GetType(RevitProjectFile))
	Public Shared SolveOrderProperty As DependencyProperty = _
		DependencyProperty.Register("SolveOrder", _
		GetType(String), _
		GetType(RevitProjectFile))
	Public Shared FileNameProperty As DependencyProperty = _
		DependencyProperty.Register("FileName", _
		GetType(String), _
		GetType(RevitProjectFile))
	Public Shared SolvedFileNameProperty As DependencyProperty = _
		DependencyProperty.Register("SolvedFileName", _
		GetType(String), _
		GetType(RevitProjectFile))
	Public Shared RuleProperty As DependencyProperty = _
		DependencyProperty.Register("Rule", _
		GetType(String), _
		GetType(RevitProjectFile))
	Public Shared DontMirrorProperty As DependencyProperty = _
		DependencyProperty.Register("DontMirror", _
		GetType(Boolean), _
		GetType(RevitProjectFile))
	Public Shared IsExpandedProperty As DependencyProperty = _
		DependencyProperty.Register("IsExpanded", _
		GetType(Boolean), _
		GetType(RevitProjectFile))
	Public Shared IsCheckedProperty As DependencyProperty = _
		DependencyProperty.Register("IsChecked", _
		GetType(Boolean), _
		GetType(RevitProjectFile))
	Public Shared IsEnabledProperty As DependencyProperty = _
		DependencyProperty.Register("IsEnabled", _
		GetType(Boolean), _
		GetType(RevitProjectFile))
	Public Shared IsCloudModelProperty As DependencyProperty = _
		DependencyProperty.Register("IsCloudModel", _
		GetType(Boolean), _
		GetType(RevitProjectFile))
	Public Shared GUIDProperty As DependencyProperty = _
		DependencyProperty.Register("GUID", _
		GetType(String), _
		GetType(RevitProjectFile))
	Public Shared ToolTipProperty As DependencyProperty = _
		DependencyProperty.Register("ToolTip", _
		GetType(String), _
		GetType(RevitProjectFile))
	''' <summary>
	''' ProjectName has no setter logic of its own; apart from direct assignment, it is filled by
	''' the ProjectId setter below.
	''' </summary>
	Public Shared ReadOnly ProjectNameProperty As DependencyProperty = _
		DependencyProperty.Register("ProjectName", _
		GetType(String), _
		GetType(RevitProjectFile))
	Public Shared ReadOnly ProjectIdProperty As DependencyProperty = _
		DependencyProperty.Register("ProjectId", _
		GetType(String), _
		GetType(RevitProjectFile))

	Public Shared ReadOnly FolderNameProperty As DependencyProperty = _
		DependencyProperty.Register("FolderName", _
		GetType(String), _
		GetType(RevitProjectFile))
	Public Shared ReadOnly FolderIdProperty As DependencyProperty = _
		DependencyProperty.Register("FolderId", _
		GetType(String), _
		GetType(RevitProjectFile))
	Public Shared ReadOnly RevitProjectGuidProperty As DependencyProperty = _
		DependencyProperty.Register("RevitProjectGuid", _
		GetType(String), _
		GetType(RevitProjectFile))

	Public Shared ReadOnly RevitModelGuidProperty As DependencyProperty = _
		DependencyProperty.Register("RevitModelGuid", _
		GetType(String), _
		GetType(RevitProjectFile))

	''' <summary>
	''' The getter returns the Object from GetValue and relies on implicit conversion to Boolean,
	''' the same pattern every wrapper in this class uses.
	''' </summary>
	Public Property FileExists As Boolean
		Get
			Return GetValue(FileExistsProperty)
		End Get
		Set(ByVal value As Boolean)
			SetValue(FileExistsProperty, value)
		End Set
	End Property
	Public Property IsSolvedFileOpen As Boolean
		Get
			Return GetValue(IsSolvedFileOpenProperty)
		End Get
		Set(ByVal value As Boolean)
			SetValue(IsSolvedFileOpenProperty, value)
		End Set
	End Property
	Public Property IsCentralFileOpen As Boolean
		Get
			Return GetValue(IsCentralFileOpenProperty)
		End Get
		Set(ByVal value As Boolean)
			SetValue(IsCentralFileOpenProperty, value)
		End Set
	End Property
	Public Property SourceFilePath As String
		Get
			Return GetValue(SourceFilePathProperty)
		End Get
		Set(ByVal value As String)
			SetValue(SourceFilePathProperty, value)
		End Set
	End Property
	Public Property SolvedFilePath As String
		Get
			Return GetValue(SolvedFilePathProperty)
		End Get
		Set(ByVal value As String)
			SetValue(SolvedFilePathProperty, value)
		End Set
	End Property
	Public Property SolveOrder As String
		Get
			Return GetValue(SolveOrderProperty)
		End Get
		Set(ByVal value As String)
			SetValue(SolveOrderProperty, value)
		End Set
	End Property
	Public Property FileName As String
		Get
			Return GetValue(FileNameProperty)
		End Get
		Set(ByVal value As String)
			SetValue(FileNameProperty, value)
		End Set
	End Property
	Public Property SolvedFileName As String
		Get
			Return GetValue(SolvedFileNameProperty)
		End Get
		Set(ByVal value As String)
			SetValue(SolvedFileNameProperty, value)
		End Set
	End Property
	Public Property Rule As String
		Get
			Return GetValue(RuleProperty)
		End Get
		Set(ByVal value As String)
			SetValue(RuleProperty, value)
		End Set
	End Property
	Public Property DontMirror As Boolean
		Get
			Return GetValue(DontMirrorProperty)
		End Get
		Set(ByVal value As Boolean)
			SetValue(DontMirrorProperty, value)
		End Set
	End Property
	Public Property IsExpanded As Boolean
		Get
			Return GetValue(IsExpandedProperty)
		End Get
		Set(ByVal value As Boolean)
			SetValue(IsExpandedProperty, value)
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
	Public Property IsEnabled As Boolean
		Get
			Return GetValue(IsEnabledProperty)
		End Get
		Set(ByVal value As Boolean)
			SetValue(IsEnabledProperty, value)
			' Disabling also unchecks the entry, but enabling it again leaves IsChecked False
			' rather than restoring it. A binding that writes IsEnabled calls SetValue directly,
			' bypassing this wrapper, so the unchecking does not happen in that case.
			If Not value Then
				IsChecked = False
			End If
		End Set
	End Property
	Public Property IsCloudModel As Boolean
		Get
			Return GetValue(IsCloudModelProperty)
		End Get
		Set(ByVal value As Boolean)
			SetValue(IsCloudModelProperty, value)
		End Set
	End Property
	Public Property GUID As String
		Get
			Return GetValue(GUIDProperty)
		End Get
		Set(ByVal value As String)
			SetValue(GUIDProperty, value)
		End Set
	End Property
	Public Property ToolTip As String
		Get
			Return GetValue(ToolTipProperty)
		End Get
		Set(ByVal value As String)
			SetValue(ToolTipProperty, value)
		End Set
	End Property
	Public Property ProjectName As String
		Get
			Return GetValue(ProjectNameProperty)
		End Get
		Set(ByVal value As String)
			SetValue(ProjectNameProperty, value)
		End Set
	End Property
	Public Property ProjectId As String
		Get
			Return GetValue(ProjectIdProperty)
		End Get
		Set(ByVal value As String)
			SetValue(ProjectIdProperty, value)
			' A non-empty id is also copied into ProjectName, overwriting any earlier name; an
			' empty or Nothing id leaves ProjectName as it was. Example: ProjectId = "p1" makes
			' ProjectName "p1".
			If Not String.IsNullOrEmpty(value) Then
				ProjectName = value
			End If
		End Set
	End Property
	Public Property FolderName As String
		Get
			Return GetValue(FolderNameProperty)
		End Get
		Set(ByVal value As String)
			SetValue(FolderNameProperty, value)
		End Set
	End Property
	Public Property FolderId As String
		Get
			Return GetValue(FolderIdProperty)
		End Get
		Set(ByVal value As String)
			SetValue(FolderIdProperty, value)
			' Same rule as ProjectId: only a non-empty id replaces FolderName.
			If Not String.IsNullOrEmpty(value) Then
				FolderName = value
			End If
		End Set
	End Property
	Public Property RevitProjectGuid As String
		Get
			Return GetValue(RevitProjectGuidProperty)
		End Get
		Set(ByVal value As String)
			SetValue(RevitProjectGuidProperty, value)
		End Set
	End Property
	Public Property RevitModelGuid As String
		Get
			Return GetValue(RevitModelGuidProperty)
		End Get
		Set(ByVal value As String)
			SetValue(RevitModelGuidProperty, value)
			' Any non-empty model GUID marks the entry as a cloud model. Setting it back to empty
			' does not clear IsCloudModel, so through this setter the flag only ever goes from
			' False to True.
			If Not String.IsNullOrEmpty(value) Then
				IsCloudModel = True
			End If
		End Set
	End Property

	''' <summary>
	''' Gives the entry a fresh random GUID and enables and expands it. Because ProjectId and
	''' FolderId are set to empty text, their name properties are left untouched and remain Nothing.
	''' </summary>
	Public Sub New()
		SourceFilePath = ""
		SolvedFilePath = ""
		SolveOrder = ""
		FileName = ""
		SolvedFileName = ""
		Rule = ""
		DontMirror = False
		IsExpanded = True
		IsEnabled = True
		GUID = System.Guid.NewGuid.ToString
		ToolTip = ""
		ProjectId = ""
		FolderId = ""
		RevitProjectGuid = ""
		RevitModelGuid = ""
	End Sub
	''' <summary>
	''' Takes the identifier from the caller instead of generating one, so the caller decides the
	''' entry's identity. Nothing here checks that _id is non-empty or unique.
	''' </summary>
	Public Sub New(ByVal _solveorder As String, ByVal _name As String, ByVal _solvedname As String, ByVal _rule As String, ByVal _dontmirror As Boolean, ByVal _id As String)
		SourceFilePath = ""
		SolvedFilePath = ""
		SolveOrder = _solveorder
		FileName = _name
		SolvedFileName = _solvedname
		Rule = _rule
		DontMirror = _dontmirror
		IsExpanded = True
		IsEnabled = True
		GUID = _id
		ToolTip = ""
		ProjectId = ""
		FolderId = ""
		RevitProjectGuid = ""
		RevitModelGuid = ""
	End Sub
	Public Sub New(ByVal _solveorder As String, ByVal _name As String, ByVal _solvedname As String, ByVal _rule As String, ByVal _dontmirror As Boolean, ByVal _id As String, ByVal _projectId As String, ByVal _folderId As String, ByVal _revitProjectGuid As String, ByVal _revitModelGuid As String)
		' Chains to the six-argument constructor first, then assigns the cloud ids through their
		' setters. This way the name copies and the IsCloudModel flag are applied after the base
		' values are in place.
		Me.New(_solveorder, _name, _solvedname, _rule, _dontmirror, _id)
		ProjectId = _projectId
		FolderId = _folderId
		RevitProjectGuid = _revitProjectGuid
		RevitModelGuid = _revitModelGuid
	End Sub
End Class
End Namespace
