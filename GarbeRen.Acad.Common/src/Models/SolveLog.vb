' Records one solve run as WPF dependency-property data and appends it as a SolveLog element to an
' XML history file. A SolveLog holds the run's user, start time, mirror flag, option set code,
' selected options and run-level error messages. It also holds one SolveLogFile per processed
' drawing file, and each of those carries its own paths, timing and error messages with entity
' handles. A constructor fills the run data, callers add SolveLogFile entries and call
' SetFinishAndSolveTime on each, and UpdateSolveHistory serializes everything at the end. The
' run's own finish time and solve time are computed at save time rather than read from its
' FinishTime and SolveTime properties.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Xml
Imports System.Xml.Linq
Imports GarbeRen.Acad.Common.HandleException
Imports GarbeRen.Common.Models
Imports GarbeRen.Logging

Namespace Models

    ''' <summary>
    ''' Holds the state of one solve run. Every property is a dependency property registered without
    ''' metadata, so an unset value reads as Nothing, zero, False or the default DateTime until a
    ''' constructor or caller assigns it.
    ''' </summary>
    Public Class SolveLog
        Inherits DependencyObject

        Public Shared UserProperty As DependencyProperty = DependencyProperty.Register("User", GetType(String), GetType(SolveLog))

        Property User As String
            Get
                Return GetValue(SolveLog.UserProperty)
            End Get
            Set(value As String)
                SetValue(SolveLog.UserProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Run-level errors. UpdateSolveHistory writes only StackTrace and Message for each entry,
        ''' while per-file errors also get Description and Entities.
        ''' </summary>
        Public Shared ErrorMessagesProperty As DependencyProperty = DependencyProperty.Register("ErrorMessages", GetType(List(Of ErrorMessageModel)), GetType(SolveLog))

        Property ErrorMessages As List(Of ErrorMessageModel)
            Get
                Return GetValue(SolveLog.ErrorMessagesProperty)
            End Get
            Set(value As List(Of ErrorMessageModel))
                SetValue(SolveLog.ErrorMessagesProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Set by the two argument-taking constructors at creation. UpdateSolveHistory measures the
        ''' run's duration from it and also passes it to the retry helper.
        ''' </summary>
        Public Shared StartTimeProperty As DependencyProperty = DependencyProperty.Register("StartTime", GetType(DateTime), GetType(SolveLog))

        Property StartTime As DateTime
            Get
                Return GetValue(SolveLog.StartTimeProperty)
            End Get
            Set(value As DateTime)
                SetValue(SolveLog.StartTimeProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' UpdateSolveHistory never reads FinishTime or SolveTime of the run. It writes the current
        ''' time and the elapsed minutes computed at save time instead.
        ''' </summary>
        Public Shared FinishTimeProperty As DependencyProperty = DependencyProperty.Register("FinishTime", GetType(DateTime), GetType(SolveLog))

        Property FinishTime As DateTime
            Get
                Return GetValue(SolveLog.FinishTimeProperty)
            End Get
            Set(value As DateTime)
                SetValue(SolveLog.FinishTimeProperty, value)
            End Set
        End Property
        Public Shared SolveTimeProperty As DependencyProperty = DependencyProperty.Register("SolveTime", GetType(Double), GetType(SolveLog))

        Property SolveTime As Double
            Get
                Return GetValue(SolveLog.SolveTimeProperty)
            End Get
            Set(value As Double)
                SetValue(SolveLog.SolveTimeProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Holds the option set code. When it is Nothing, the OptSet attribute is left out of the
        ''' XML rather than written empty.
        ''' </summary>
        Public Shared OptionSetProperty As DependencyProperty = DependencyProperty.Register("OptionSet", GetType(String), GetType(SolveLog))

        Property OptionSet As String
            Get
                Return GetValue(SolveLog.OptionSetProperty)
            End Get
            Set(value As String)
                SetValue(SolveLog.OptionSetProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Written to the OptSels element sorted by Code, so the order in the file does not depend
        ''' on the order in which options were added.
        ''' </summary>
        Public Shared SelectedOptionsProperty As DependencyProperty = DependencyProperty.Register("SelectedOptions", GetType(ObservableCollection(Of OptSel)), GetType(SolveLog))

        Property SelectedOptions As ObservableCollection(Of OptSel)
            Get
                Return GetValue(SolveLog.SelectedOptionsProperty)
            End Get
            Set(value As ObservableCollection(Of OptSel))
                SetValue(SolveLog.SelectedOptionsProperty, value)
            End Set
        End Property
        Public Shared MirrorProperty As DependencyProperty = DependencyProperty.Register("Mirror", GetType(Boolean), GetType(SolveLog))

        Property Mirror As Boolean
            Get
                Return GetValue(SolveLog.MirrorProperty)
            End Get
            Set(value As Boolean)
                SetValue(SolveLog.MirrorProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Neither IsSelected nor SelSolveLogFile is written to the history file by
        ''' UpdateSolveHistory.
        ''' </summary>
        Public Shared IsSelectedProperty As DependencyProperty = DependencyProperty.Register("IsSelected", GetType(Boolean), GetType(SolveLog))

        Property IsSelected As Boolean
            Get
                Return GetValue(SolveLog.IsSelectedProperty)
            End Get
            Set(value As Boolean)
                SetValue(SolveLog.IsSelectedProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' One entry per processed file. Each is serialized with its own paths, timing and nested
        ''' error messages.
        ''' </summary>
        Public Shared SolveLogFilesProperty As DependencyProperty = DependencyProperty.Register("SolveLogFiles", GetType(ObservableCollection(Of SolveLogFile)), GetType(SolveLog))

        Property SolveLogFiles As ObservableCollection(Of SolveLogFile)
            Get
                Return GetValue(SolveLog.SolveLogFilesProperty)
            End Get
            Set(value As ObservableCollection(Of SolveLogFile))
                SetValue(SolveLog.SolveLogFilesProperty, value)
            End Set
        End Property
        Public Shared SelSolveLogFileProperty As DependencyProperty = DependencyProperty.Register("SelSolveLogFile", GetType(SolveLogFile), GetType(SolveLog))

        Property SelSolveLogFile As SolveLogFile
            Get
                Return GetValue(SolveLog.SelSolveLogFileProperty)
            End Get
            Set(value As SolveLogFile)
                SetValue(SolveLog.SelSolveLogFileProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Appends this run as a new SolveLog element under the root of the history file at _path,
        ''' then saves the whole document back to the same path. With addDelay, both the load and
        ''' the save go through SolveTools.RetryWithDelay. Without it, they run once directly.
        ''' </summary>
        Public Sub UpdateSolveHistory(_path As String, Optional addDelay As Boolean = False) 'SolveQueue
            Try
                LogService._logger.LogInformation($"{NameOf(SolveLog)}.{NameOf(UpdateSolveHistory)} START")
                Dim xDoc As New XDocument
                xDoc = Nothing

                ' Captured once before loading and handed, together with StartTime, to both retry
                ' calls, so the load and the save use the same reference time.
                Dim SolveTime = Date.Now

                If File.Exists(_path) Then
                    If addDelay Then
                        Try
                            SolveTools.RetryWithDelay(Sub() xDoc = XDocument.Load(_path), SolveTime, StartTime)
                        Catch ex As RetryFailedException
                            Throw
                        End Try
                    Else
                        xDoc = XDocument.Load(_path)
                    End If
                Else
                    ' A new history starts with an XML 1.0 declaration and an empty SolveHistory
                    ' root. An existing file keeps whatever root element it was loaded with.
                    xDoc = New XDocument(New XDeclaration("1.0", Nothing, Nothing))
                    xDoc.Add(New XElement("SolveHistory"))
                End If

                Dim xSolveLog As New XElement("SolveLog")

                xSolveLog.Add(New XAttribute("User", Me.User))
                ' Times are written as month without a leading zero, two-digit day and year, and
                ' 24-hour time, with no time zone.
                xSolveLog.Add(New XAttribute("StartTime", StartTime.ToString("M/dd/yy HH:mm:ss")))
                xSolveLog.Add(New XAttribute("FinishTime", Date.Now.ToString("M/dd/yy HH:mm:ss")))
                ' Elapsed minutes since StartTime, rounded to two places. For example, a run of
                ' 100 seconds gives 100 / 60 = 1.6667, which is stored as 1.67.
                xSolveLog.Add(New XAttribute("SolveTime", Math.Round((Date.Now - StartTime).TotalMinutes, 2)))
                xSolveLog.Add(New XAttribute("Mirror", Me.Mirror))
                If Not IsNothing(Me.OptionSet) Then
                    xSolveLog.Add(New XAttribute("OptSet", Me.OptionSet))
                End If
                Dim xOptSels As New XElement("OptSels")
                ' ToList takes a snapshot of the sorted options before the loop. Each OptSel
                ' becomes an element whose text is its Code.
                For Each OptSel In Me.SelectedOptions.OrderBy(Function(osTmp) osTmp.Code).ToList
                    Dim xOptSel As New XElement("OptSel", OptSel.Code)
                    xOptSels.Add(xOptSel)
                Next
                xSolveLog.Add(xOptSels)
                Dim xErrorMessages As New XElement("ErrorMessages")
                For Each ErrorMessage In Me.ErrorMessages
                    Dim xErrorMessage = New XElement("ErrorMessage")
                    xErrorMessage.Add(New XElement("StackTrace", ErrorMessage.StackTrace))
                    xErrorMessage.Add(New XElement("Message", ErrorMessage.Message))
                    xErrorMessages.Add(xErrorMessage)
                Next
                xSolveLog.Add(xErrorMessages)

                Dim xSolveLogFiles = New XElement("SolveLogFiles")
                For Each logFile In Me.SolveLogFiles
                    Dim xSolveLogFile = New XElement("SolveLogFile")
                    ' XAttribute rejects a Nothing value, so a path of Nothing ends the method in
                    ' the warning catch before anything is saved. The SolveLogFile constructor
                    ' starts both paths as empty strings.
                    xSolveLogFile.Add(New XAttribute("SourceFilePath", logFile.SourceFilePath))
                    xSolveLogFile.Add(New XAttribute("SolvedFilePath", logFile.SolvedFilePath))
                    xSolveLogFile.Add(New XAttribute("StartTime", logFile.StartTime.ToString("M/dd/yy HH:mm:ss")))
                    xSolveLogFile.Add(New XAttribute("FinishTime", logFile.FinishTime.ToString("M/dd/yy HH:mm:ss")))
                    ' These are the file's stored timing values, not values computed here. If
                    ' SetFinishAndSolveTime was never called, FinishTime is written as the default
                    ' DateTime and SolveTime as 0.
                    xSolveLogFile.Add(New XAttribute("SolveTime", logFile.SolveTime))

                    'Add ErrorMessages
                    Dim xErrorMessages2 As New XElement("ErrorMessages")
                    For Each ErrorMessage In logFile.ErrorMessages
                        Dim xErrorMessage = New XElement("ErrorMessage")
                        xErrorMessage.Add(New XElement("Description", ErrorMessage.Description))
                        xErrorMessage.Add(New XElement("Message", ErrorMessage.Message))
                        xErrorMessage.Add(New XElement("StackTrace", ErrorMessage.StackTrace))
                        Dim xEntities = New XElement("Entities")
                        ' Each entity is recorded only by its Handle and Type, as attributes of an
                        ' Entity element.
                        For Each ent In ErrorMessage.Entities
                            Dim xEntity = New XElement("Entity")
                            xEntity.Add(New XAttribute("Handle", ent.Handle))
                            xEntity.Add(New XAttribute("Type", ent.Type))
                            xEntities.Add(xEntity)
                        Next
                        xErrorMessage.Add(xEntities)
                        xErrorMessages2.Add(xErrorMessage)
                    Next
                    xSolveLogFile.Add(xErrorMessages2)

                    xSolveLogFiles.Add(xSolveLogFile)
                Next
                xSolveLog.Add(xSolveLogFiles)

                ' Adding to the root keeps all earlier SolveLog elements, so the file grows by one
                ' run per call.
                xDoc.Root.Add(xSolveLog)

                If addDelay = True Then
                    Try
                        ' Saving rewrites the whole file from the in-memory document, including
                        ' every run that was loaded.
                        SolveTools.RetryWithDelay(Sub() xDoc.Save(_path), SolveTime, StartTime)
                    Catch ex As RetryFailedException
                        Throw
                    End Try
                Else
                    xDoc.Save(_path)
                End If
            Catch ex As RetryFailedException
                Throw
            Catch ex As Exception
                LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            End Try

            LogService._logger.LogInformation($"{NameOf(SolveLog)}.{NameOf(UpdateSolveHistory)} END")
        End Sub
        ''' <summary>
        ''' Keeps only characters that XmlConvert.IsXmlChar accepts, so control characters such as
        ''' U+0001 are dropped. Surrogate halves are tested one at a time and also fail, so
        ''' characters outside the Basic Multilingual Plane are removed as well.
        ''' </summary>
        Private Shared Function RemoveInvalidXmlChars(text As String) As String
            Dim validXmlChars As Char() = text.Where(Function(ch) System.Xml.XmlConvert.IsXmlChar(ch)).ToArray()
            Return New String(validXmlChars)
        End Function
        ''' <summary>
        ''' Returns True when VerifyXmlChars finds no invalid character. The exception it throws on
        ''' the first invalid one, or any other exception, becomes False.
        ''' </summary>
        Private Shared Function IsValidXmlString(text As String) As Boolean
            Try
                System.Xml.XmlConvert.VerifyXmlChars(text)
                Return True
            Catch Ex As Exception
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Leaves StartTime at the default DateTime and Mirror False, but creates empty collections
        ''' so UpdateSolveHistory has something to iterate.
        ''' </summary>
        Public Sub New()
            User = ""
            Me.SelectedOptions = New ObservableCollection(Of OptSel)
            Me.ErrorMessages = New List(Of ErrorMessageModel)
            Me.SolveLogFiles = New ObservableCollection(Of SolveLogFile)
        End Sub
        ''' <summary>
        ''' Starts the run clock at construction and copies the given options into a new collection,
        ''' so later changes to the caller's list are not seen. OptionSet stays Nothing, so no
        ''' OptSet attribute is written.
        ''' </summary>
        Public Sub New(_OptSels As List(Of OptSel), _mirror As Boolean)
            StartTime = Date.Now
            User = Environment.UserName
            Me.SelectedOptions = New ObservableCollection(Of OptSel)(_OptSels)
            Me.Mirror = _mirror
            Me.ErrorMessages = New List(Of ErrorMessageModel)
            Me.SolveLogFiles = New ObservableCollection(Of SolveLogFile)
        End Sub
        ''' <summary>
        ''' Builds the selected options in this order: the default option set read from lspecfile,
        ''' then the given set's options, then one OptSel per distinct non-empty option-group code,
        ''' then a final ALWAYS entry. For example, A and B in group G1, C in G2 and D without a
        ''' group give A, B, C, D, G1, G2, ALWAYS.
        ''' </summary>
        Public Sub New(lspecfile As String, _OptSet As OptSet,
                       _mirror As Boolean)
            OptionSet = _OptSet.Code
            StartTime = Date.Now
            User = Environment.UserName
            Mirror = _mirror
            ErrorMessages = New List(Of ErrorMessageModel)
            SolveLogFiles = New ObservableCollection(Of SolveLogFile)

            'Add optsels from defaultoptset
            Dim OptSels As List(Of OptSel) = GarbeRen.Common.GarbeRenXml.GetDefaultOptSetOptSels(lspecfile, True)
            ' Options present in both the default set and _OptSet appear twice, because nothing
            ' here removes duplicates among ordinary options.
            For Each OptSel In _OptSet.OptSels.ToList
                OptSels.Add(OptSel)
            Next
            Dim GroupOptSels As New List(Of OptSel)
            For Each Os In OptSels
                If Not String.IsNullOrEmpty(Os.OptGroup.Code) Then
                    ' Only group entries already collected are checked, so a group code that also
                    ' exists as an ordinary option code is still added.
                    If GroupOptSels.Where(Function(gs) gs.Code = Os.OptGroup.Code).Count < 1 Then
                        GroupOptSels.Add(New OptSel(Os.OptGroup.Code, "", False))
                    End If
                End If
            Next
            For Each goptsel In GroupOptSels
                OptSels.Add(goptsel)
            Next
            OptSels.Add(New OptSel("ALWAYS", "", False))
            SelectedOptions = New ObservableCollection(Of OptSel)(OptSels)
        End Sub

    End Class
    ''' <summary>
    ''' Holds one processed file's source and solved paths, timing and errors. UpdateSolveHistory
    ''' serializes all of it except SelErrorMessage.
    ''' </summary>
    Public Class SolveLogFile
        Inherits DependencyObject

        Public Shared SourceFilePathProperty As DependencyProperty = DependencyProperty.Register("SourceFilePath", GetType(String), GetType(SolveLogFile))

        Property SourceFilePath As String
            Get
                Return GetValue(SolveLogFile.SourceFilePathProperty)
            End Get
            Set(value As String)
                SetValue(SolveLogFile.SourceFilePathProperty, value)
            End Set
        End Property
        Public Shared SolvedFilePathProperty As DependencyProperty = DependencyProperty.Register("SolvedFilePath", GetType(String), GetType(SolveLogFile))

        Property SolvedFilePath As String
            Get
                Return GetValue(SolveLogFile.SolvedFilePathProperty)
            End Get
            Set(value As String)
                SetValue(SolveLogFile.SolvedFilePathProperty, value)
            End Set
        End Property
        Public Shared ErrorMessagesProperty As DependencyProperty = DependencyProperty.Register("ErrorMessages", GetType(List(Of ErrorMessageModel)), GetType(SolveLogFile))

        Property ErrorMessages As List(Of ErrorMessageModel)
            Get
                Return GetValue(SolveLogFile.ErrorMessagesProperty)
            End Get
            Set(value As List(Of ErrorMessageModel))
                SetValue(SolveLogFile.ErrorMessagesProperty, value)
            End Set
        End Property
        Public Shared ReadOnly SelErrorMessageProperty As DependencyProperty = DependencyProperty.Register("SelErrorMessage", GetType(ErrorMessageModel), GetType(SolveLogFile))

        Property SelErrorMessage As ErrorMessageModel
            Get
                Return GetValue(SolveLogFile.SelErrorMessageProperty)
            End Get
            Set(value As ErrorMessageModel)
                SetValue(SolveLogFile.SelErrorMessageProperty, value)
            End Set
        End Property
        Public Shared StartTimeProperty As DependencyProperty = DependencyProperty.Register("StartTime", GetType(DateTime), GetType(SolveLogFile))

        Property StartTime As DateTime
            Get
                Return GetValue(SolveLogFile.StartTimeProperty)
            End Get
            Set(value As DateTime)
                SetValue(SolveLogFile.StartTimeProperty, value)
            End Set
        End Property
        Public Shared FinishTimeProperty As DependencyProperty = DependencyProperty.Register("FinishTime", GetType(DateTime), GetType(SolveLogFile))

        Property FinishTime As DateTime
            Get
                Return GetValue(SolveLogFile.FinishTimeProperty)
            End Get
            Set(value As DateTime)
                SetValue(SolveLogFile.FinishTimeProperty, value)
            End Set
        End Property
        Public Shared SolveTimeProperty As DependencyProperty = DependencyProperty.Register("SolveTime", GetType(Double), GetType(SolveLogFile))

        Property SolveTime As Double
            Get
                Return GetValue(SolveLogFile.SolveTimeProperty)
            End Get
            Set(value As Double)
                SetValue(SolveLogFile.SolveTimeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Stamps the finish time and stores the elapsed minutes since StartTime, rounded to two
        ''' places; for example, 3 minutes 30 seconds gives 3.5. Call it once the file is done,
        ''' before the history is saved.
        ''' </summary>
        Public Sub SetFinishAndSolveTime()
            Me.FinishTime = Date.Now
            Me.SolveTime = Math.Round((Me.FinishTime - Me.StartTime).TotalMinutes, 2)
        End Sub
        ''' <summary>
        ''' StartTime is the construction time, so SolveTime measures from here unless a caller
        ''' resets it. The empty paths keep the XAttribute calls in UpdateSolveHistory from
        ''' receiving Nothing.
        ''' </summary>
        Public Sub New()
            StartTime = Date.Now
            SourceFilePath = ""
            SolvedFilePath = ""
            ErrorMessages = New List(Of ErrorMessageModel)
        End Sub

    End Class

End Namespace
