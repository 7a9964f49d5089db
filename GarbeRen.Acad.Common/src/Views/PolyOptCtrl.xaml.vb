' Code-behind for a control bound to a PolyOptCond, exposing commands that edit its rule and its
' origin and destination handles. The set commands pass through AddSelectDatum, which makes sure
' the datum block and layer exist and then lets the user add or pick a block in the drawing. It
' returns that block's handle string, which is stored on the condition, after which the PolyOpt
' label is refreshed through DwgTools. The set and reset commands do nothing but show a message
' box when the hosting EditPolyOpt window is a modal dialog. Failures in AddSelectDatum and in the
' CanExecute checks are logged as warnings and become an empty string or False.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Common.Views
Imports GarbeRen.Logging

Namespace Views
Partial Public Class PolyOptCtrl

    Private Sub tbRule_LostFocus(sender As Object, e As RoutedEventArgs)
        Try
            Dim oIp As PolyOptCond = DirectCast(DataContext, PolyOptCond)
        Catch ex As Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
        End Try
    End Sub

    ''' <summary>
    ''' An empty or Nothing result from AddSelectDatum, including the "" returned after an
    ''' exception, leaves OriginHandle unchanged and the label is not redrawn.
    ''' </summary>
    Private Sub SetOrigin(poc As PolyOptCond)
        LogService._logger.LogInformation($"{NameOf(PolyOptCtrl)}.{NameOf(SetOrigin)} START")

        Dim strOriginHandle As String = AddSelectDatum()
        If Not String.IsNullOrEmpty(strOriginHandle) Then
            poc.OriginHandle = strOriginHandle
            DwgTools.RefreshPolyOptLabel(poc.PolyOpt, True)
        End If

        LogService._logger.LogInformation($"{NameOf(PolyOptCtrl)}.{NameOf(SetOrigin)} END")
    End Sub

    ''' <summary>
    ''' Same flow as SetOrigin, but the chosen handle is written to DestinationHandle.
    ''' </summary>
    Private Sub SetDestination(poc As PolyOptCond)
        LogService._logger.LogInformation($"{NameOf(PolyOptCtrl)}.{NameOf(SetDestination)} START")

        Dim strDestinationHandle As String = AddSelectDatum()
        If Not String.IsNullOrEmpty(strDestinationHandle) Then
            poc.DestinationHandle = strDestinationHandle
            DwgTools.RefreshPolyOptLabel(poc.PolyOpt, True)
        End If

        LogService._logger.LogInformation($"{NameOf(PolyOptCtrl)}.{NameOf(SetDestination)} END")
    End Sub

#Region "SetOrigin, SetDestination"

    ''' <summary>
    ''' Reaches the drawing through the active MDI document's editor and returns the handle from
    ''' UserInput.AddOrSelectBlock, or "" if anything throws.
    ''' </summary>
    Private Function AddSelectDatum() As String
        Try
            LogService._logger.LogInformation($"{NameOf(PolyOptCtrl)}.{NameOf(AddSelectDatum)} START")

            Dim doc As Autodesk.AutoCAD.ApplicationServices.Document =
                    Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            Dim ed As Autodesk.AutoCAD.EditorInput.Editor = doc.Editor
            Dim db As Autodesk.AutoCAD.DatabaseServices.Database = doc.Database

            ' The interaction is tied to the window hosting this control. Returning from inside
            ' the Using still disposes it, so the window is restored before the handle reaches the
            ' caller.
            Using ed.StartUserInteraction(Window.GetWindow(Me))

                'Datum block logic
                Dim blkid As Autodesk.AutoCAD.DatabaseServices.ObjectId =
                        DwgTools.GetBlockId(GarbeRenDefaults.DatumBlockName)
                ' A missing datum block definition is created here rather than being passed on as
                ' a null id.
                If blkid.IsNull Then blkid = DwgTools.CreateBlockId(GarbeRenDefaults.DatumBlockName)
                Dim layerid As Autodesk.AutoCAD.DatabaseServices.ObjectId =
                        DwgTools.GetLayerId(Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase,
                                            GarbeRenDefaults.OptionDatumLayerName)
                ' A missing layer is created with the default color's ACI index and an empty third
                ' argument.
                If layerid.IsNull Then _
                    layerid = DwgTools.CreateLayer(GarbeRenDefaults.OptionDatumLayerName,
                                                        GarbeRenDefaults.OptionDatumLayerColor.ColorIndex, "")

                Return UserInput.AddOrSelectBlock(blkid, layerid)
            End Using

        Catch ex As Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            ' Any exception, such as having no active document, ends up as "", which SetOrigin and
            ' SetDestination treat as nothing chosen.
            Return ""
        End Try
    End Function

#End Region

#Region "RuleBuilder"
    ''' <summary>
    ''' A new RelayCommand is built on every read of this property, as with the other command
    ''' properties below.
    ''' </summary>
    Public ReadOnly Property RuleBuilderCommand As ICommand
        Get
            Return New RelayCommand(AddressOf RuleBuilderCommand_Execute, AddressOf RuleBuilderCommand_CanExecute)
        End Get
    End Property

    Private Function RuleBuilderCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The lspec file comes from the hosting EditPolyOpt window. The builder is seeded with the
    ''' condition's current rule, parsed through OptRule.
    ''' </summary>
    Private Sub RuleBuilderCommand_Execute(poc As PolyOptCond)
        LogService._logger.LogInformation($"{NameOf(PolyOptCtrl)}.{NameOf(RuleBuilderCommand_Execute)} START")

        Dim strFile As String = TryCast(Window.GetWindow(Me), EditPolyOpt).lspecFile

        Dim rb As New RuleBuilder(strFile)
        rb.Rule = New OptRule(strFile, poc.Rule)
        ' Option groups are reloaded from the GarbeRen XML each time the builder opens.
        rb.OptGroups = GarbeRenXml.GetOptGroups(GarbeRenDefaults.GetGarbeRenXML)
        ' ShowModalWindow returns a nullable Boolean. Only True writes the rebuilt rule string
        ' back; False or Nothing leaves poc.Rule as it was.
        If Autodesk.AutoCAD.ApplicationServices.Core.Application.ShowModalWindow(rb) Then
            poc.Rule = rb.Rule.GetRuleString()
        End If

        LogService._logger.LogInformation($"{NameOf(PolyOptCtrl)}.{NameOf(RuleBuilderCommand_Execute)} END")
    End Sub
#End Region

#Region "SetOriginCommand, SetDestinationCommand"
    Public ReadOnly Property SetOriginCommand As ICommand
        Get
            Return New RelayCommand(AddressOf SetOriginCommand_Execute, AddressOf SetOriginCommand_CanExecute)
        End Get
    End Property

    Private Function SetOriginCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' The command parameter is handed to SetOrigin as is, so it is expected to be the PolyOptCond
    ''' being edited.
    ''' </summary>
    Private Sub SetOriginCommand_Execute(obj As Object)
        LogService._logger.LogInformation($"{NameOf(PolyOptCtrl)}.{NameOf(SetOriginCommand_Execute)} START")

        Dim oEditPolyOpt As EditPolyOpt = TryCast(Window.GetWindow(Me), EditPolyOpt)
        ' In modal edit mode the origin is never changed; the user only sees the warning box.
        If oEditPolyOpt.IsModalDialog Then
            MessageBox.Show("Function not available in current edit mode.", "GarbeRen", MessageBoxButton.OK,
                            MessageBoxImage.Exclamation)
        Else
            SetOrigin(obj)
        End If

        LogService._logger.LogInformation($"{NameOf(PolyOptCtrl)}.{NameOf(SetOriginCommand_Execute)} END")
    End Sub

    Public ReadOnly Property SetDestinationCommand As ICommand
        Get
            Return New RelayCommand(AddressOf SetDestinationCommand_Execute, AddressOf SetDestinationCommand_CanExecute)
        End Get
    End Property

    Private Function SetDestinationCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Same guard and flow as SetOriginCommand_Execute, ending in SetDestination.
    ''' </summary>
    Private Sub SetDestinationCommand_Execute(obj As Object)
        LogService._logger.LogInformation($"{NameOf(PolyOptCtrl)}.{NameOf(SetDestinationCommand_Execute)} START")
        Dim oEditPolyOpt As EditPolyOpt = TryCast(Window.GetWindow(Me), EditPolyOpt)
        If oEditPolyOpt.IsModalDialog Then
            MessageBox.Show("Function not available in current edit mode.", "GarbeRen", MessageBoxButton.OK,
                            MessageBoxImage.Exclamation)
        Else
            SetDestination(obj)
        End If

        LogService._logger.LogInformation($"{NameOf(PolyOptCtrl)}.{NameOf(SetDestinationCommand_Execute)} END")
    End Sub
#End Region

#Region "ResetOriginCommand, ResetDestinationCommand"
    Public ReadOnly Property ResetOriginCommand As ICommand
        Get
            Return New RelayCommand(AddressOf ResetOriginCommand_Execute, AddressOf ResetOriginCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Checks the DataContext, not the command parameter. It returns True only when an origin
    ''' handle is set, so reset is offered only when there is something to clear. A DataContext that
    ''' is not a PolyOptCond makes TryCast yield Nothing, the property read throws, and the catch
    ''' returns False.
    ''' </summary>
    Private Function ResetOriginCommand_CanExecute(obj As Object) As Boolean
        Try
            If String.IsNullOrEmpty(TryCast(DataContext, PolyOptCond).OriginHandle) Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            Return False
        End Try
    End Function

    Private Sub ResetOriginCommand_Execute(poc As PolyOptCond)
        LogService._logger.LogInformation($"{NameOf(PolyOptCtrl)}.{NameOf(ResetOriginCommand_Execute)} START")

        Dim oEditPolyOpt As EditPolyOpt = TryCast(Window.GetWindow(Me), EditPolyOpt)
        If oEditPolyOpt.IsModalDialog Then
            MessageBox.Show("Function not available in current edit mode.", "GarbeRen", MessageBoxButton.OK,
                            MessageBoxImage.Exclamation)
        Else
            ' Once the handle is cleared, ResetOriginCommand_CanExecute reports False for this
            ' condition.
            poc.OriginHandle = Nothing
            DwgTools.RefreshPolyOptLabel(poc.PolyOpt, True)
        End If

        LogService._logger.LogInformation($"{NameOf(PolyOptCtrl)}.{NameOf(ResetOriginCommand_Execute)} END")
    End Sub

    Public ReadOnly Property ResetDestinationCommand As ICommand
        Get
            Return _
                New RelayCommand(AddressOf ResetDestinationCommand_Execute,
                                 AddressOf ResetDestinationCommand_CanExecute)
        End Get
    End Property

    ''' <summary>
    ''' Mirrors ResetOriginCommand_CanExecute for DestinationHandle, including False on any
    ''' exception.
    ''' </summary>
    Private Function ResetDestinationCommand_CanExecute(obj As Object) As Boolean
        Try
            If String.IsNullOrEmpty(TryCast(DataContext, PolyOptCond).DestinationHandle) Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            Return False
        End Try
    End Function

    Private Sub ResetDestinationCommand_Execute(poc As PolyOptCond)
        LogService._logger.LogInformation($"{NameOf(PolyOptCtrl)}.{NameOf(ResetDestinationCommand_Execute)} START")

        Dim oEditPolyOpt As EditPolyOpt = TryCast(Window.GetWindow(Me), EditPolyOpt)
        If oEditPolyOpt.IsModalDialog Then
            MessageBox.Show("Function not available in current edit mode.", "GarbeRen", MessageBoxButton.OK,
                            MessageBoxImage.Exclamation)
        Else
            ' Once the handle is cleared, ResetDestinationCommand_CanExecute reports False.
            poc.DestinationHandle = Nothing
            DwgTools.RefreshPolyOptLabel(poc.PolyOpt, True)
        End If

        LogService._logger.LogInformation($"{NameOf(PolyOptCtrl)}.{NameOf(ResetDestinationCommand_Execute)} END")
    End Sub
#End Region

End Class

End Namespace
