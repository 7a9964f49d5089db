' Code-behind for a WPF control bound to a LocationOptCond, exposing commands that edit the
' condition's rule, origin handle and destination handle. Setting an origin or destination goes
' through AddSelectDatum, which makes sure the datum block definition and its layer exist in the
' drawing and then lets the user add or select a datum block, returning its handle. After each
' change to a handle, the owning LocationOpt's label in the drawing is refreshed through DwgTools.
' The control expects to sit inside an EditLocationOpt window, from which it reads the lspec file
' path and whether it is shown as a modal dialog.
Imports System.Windows
Imports System.Windows.Controls
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports GarbeRen.Acad.Common.Helpers
Imports GarbeRen.Acad.Common.Models
Imports GarbeRen.Acad.Common.ViewModel
Imports GarbeRen.Common
Imports GarbeRen.Common.Models
Imports GarbeRen.Common.Views
Imports GarbeRen.Logging
Imports Microsoft.Extensions.Logging
Imports System.ComponentModel
Imports System.Windows.Input
Imports Application = Autodesk.AutoCAD.ApplicationServices.Core.Application


Namespace Views
Public Class LocationOptCtrl

    ''' <summary>
    ''' Only reads the DataContext as a LocationOptCond; a DataContext of another type makes the
    ''' conversion throw, which is logged as a warning and otherwise ignored.
    ''' </summary>
    Private Sub tbRule_LostFocus(sender As Object, e As RoutedEventArgs)
        Try
            Dim _cond As LocationOptCond = DataContext
        Catch ex As Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
        End Try
    End Sub

    ''' <summary>
    ''' Stores a newly picked datum handle as the condition's origin; an empty handle from
    ''' AddSelectDatum, including the empty string it returns after an exception, leaves the current
    ''' origin untouched and skips the label refresh.
    ''' </summary>
    Private Sub SetOrigin(cond As LocationOptCond)
        LogService._logger.LogInformation($"{NameOf(LocationOptCtrl)}.{NameOf(SetOrigin)} START")
        Dim handle As String = AddSelectDatum()
        If Not String.IsNullOrEmpty(handle) Then
            cond.OriginHandle = handle
            DwgTools.RefreshLocationOptLabel(cond.LocationOpt)
        End If
        LogService._logger.LogInformation($"{NameOf(LocationOptCtrl)}.{NameOf(SetOrigin)} END")
    End Sub

    ''' <summary>
    ''' Same flow as SetOrigin, but the picked handle goes into DestinationHandle.
    ''' </summary>
    Private Sub SetDestination(cond As LocationOptCond)
        LogService._logger.LogInformation($"{NameOf(LocationOptCtrl)}.{NameOf(SetDestination)} START")
        Dim handle As String = AddSelectDatum()
        If Not String.IsNullOrEmpty(handle) Then
            cond.DestinationHandle = handle
            DwgTools.RefreshLocationOptLabel(cond.LocationOpt)
        End If
        LogService._logger.LogInformation($"{NameOf(LocationOptCtrl)}.{NameOf(SetDestination)} END")
    End Sub

    ''' <summary>
    ''' Returns the handle of a datum block the user adds or selects in the active drawing, or an
    ''' empty string on failure.
    ''' </summary>
    Private Function AddSelectDatum() As String
        Try
            LogService._logger.LogInformation($"{NameOf(LocationOptCtrl)}.{NameOf(AddSelectDatum)} START")

            Dim doc As Autodesk.AutoCAD.ApplicationServices.Document = Application.DocumentManager.MdiActiveDocument
            Dim ed As Editor = doc.Editor
            Dim db As Database = doc.Database

            ' Hands control to the drawing editor for the pick; disposing the interaction at the
            ' end of the Using block returns control to the hosting window.
            Using ed.StartUserInteraction(Window.GetWindow(Me))
                ' The datum block definition is created on first use, so the pick gets a block id
                ' even in a drawing that has none yet.
                Dim blkId As ObjectId = DwgTools.GetBlockId(GarbeRenDefaults.DatumBlockName)
                If blkId.IsNull Then
                    blkId = DwgTools.CreateBlockId(GarbeRenDefaults.DatumBlockName)

                End If

                Dim layerId As ObjectId = DwgTools.GetLayerId(HostApplicationServices.WorkingDatabase, GarbeRenDefaults.OptionDatumLayerName)
                ' Likewise the datum layer is created with its default colour index when missing,
                ' so the block always has its target layer.
                If layerId.IsNull Then
                    layerId = DwgTools.CreateLayer(GarbeRenDefaults.OptionDatumLayerName, GarbeRenDefaults.OptionDatumLayerColor.ColorIndex)
                End If

                Return UserInput.AddOrSelectBlock(blkId, layerId)
            End Using
        Catch ex As Exception
            ' Any failure, for instance with no active document, is logged and turned into an
            ' empty string, which SetOrigin and SetDestination treat as nothing picked.
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            Return ""
        End Try
    End Function

    '################ Commands Start

    Public ReadOnly Property RuleBuilderCommand As ICommand
        Get
            ' Each read of the property builds a new RelayCommand, so a binding gets a fresh
            ' instance whenever it re-reads the property.
            Return New RelayCommand(AddressOf RuleBuilderCommand_Execute, AddressOf RuleBuilderCommand_CanExecute)
        End Get
    End Property
    Private Function RuleBuilderCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Opens the rule builder on the condition's current rule and writes the edited rule back as a
    ''' string.
    ''' </summary>
    Private Sub RuleBuilderCommand_Execute(cond As LocationOptCond)
        LogService._logger.LogInformation($"{NameOf(LocationOptCtrl)}.{NameOf(RuleBuilderCommand_Execute)} START")
        ' The lspec file path comes from the hosting EditLocationOpt window, so this command
        ' relies on the control sitting in such a window.
        Dim lspecFile As String = TryCast(Window.GetWindow(Me), EditLocationOpt).lspecFile
        Dim rule As New RuleBuilder(lspecFile)
        rule.Rule = New OptRule(lspecFile, cond.Rule)
        ' The builder is given every option group from the GarbeRen XML, with the two filter
        ' arguments left as Nothing.
        rule.OptGroups = GarbeRenXml.GetOptGroups(GarbeRenDefaults.GetGarbeRenXML, Nothing, Nothing, True)
        ' The rule is written back only when the dialog returns True; on cancel cond.Rule keeps
        ' its old string.
        If Application.ShowModalWindow(rule) Then
            cond.Rule = rule.Rule.GetRuleString
        End If
        LogService._logger.LogInformation($"{NameOf(LocationOptCtrl)}.{NameOf(RuleBuilderCommand_Execute)} END")
    End Sub

    Public ReadOnly Property SetOriginCommand As ICommand
        Get
            Return New RelayCommand(AddressOf SetOriginCommand_Execute, AddressOf SetOriginCommand_CanExecute)
        End Get
    End Property
    Private Function SetOriginCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' The command parameter is handed to SetOrigin, which converts it to LocationOptCond.
    ''' </summary>
    Private Sub SetOriginCommand_Execute(obj As Object)
        LogService._logger.LogInformation($"{NameOf(LocationOptCtrl)}.{NameOf(SetOriginCommand_Execute)} START")
        ' Picking in the drawing is refused while the hosting EditLocationOpt is shown as a modal
        ' dialog; the user gets a warning and the condition is left as it is.
        If TryCast(Window.GetWindow(Me), EditLocationOpt).IsModalDialog Then
            MessageBox.Show("Function not available in current edit mode.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning)
        Else
            SetOrigin(obj)
        End If
        LogService._logger.LogInformation($"{NameOf(LocationOptCtrl)}.{NameOf(SetOriginCommand_Execute)} END")
    End Sub

    Public ReadOnly Property SetDestinationCommand As ICommand
        Get
            Return New RelayCommand(AddressOf SetDestinationCommand_Execute, AddressOf SetDestinationCommand_CanExecute)
        End Get
    End Property
    Private Function SetDestinationCommand_CanExecute(obj As Object) As Boolean
        Return True
    End Function
    Private Sub SetDestinationCommand_Execute(obj As Object)
        LogService._logger.LogInformation($"{NameOf(LocationOptCtrl)}.{NameOf(SetDestinationCommand_Execute)} START")
        If TryCast(Window.GetWindow(Me), EditLocationOpt).IsModalDialog Then
            MessageBox.Show("Function not available in current edit mode.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning)
        Else
            SetDestination(obj)
        End If
        LogService._logger.LogInformation($"{NameOf(LocationOptCtrl)}.{NameOf(SetDestinationCommand_Execute)} END")
    End Sub

    Public ReadOnly Property ResetOriginCommand As ICommand
        Get
            Return New RelayCommand(AddressOf ResetOriginCommand_Execute, AddressOf ResetOriginCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' Enables Reset Origin only when an origin handle is set. If the DataContext is not a
    ''' LocationOptCond, TryCast yields Nothing, the property access throws, and the catch returns
    ''' False so the command stays disabled.
    ''' </summary>
    Private Function ResetOriginCommand_CanExecute(obj As Object) As Boolean
        Try
            Dim cond As LocationOptCond = TryCast(DataContext, LocationOptCond)
            If String.IsNullOrEmpty(cond.OriginHandle) Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            Return False
        End Try
    End Function
    Private Sub ResetOriginCommand_Execute(cond As LocationOptCond)
        LogService._logger.LogInformation($"{NameOf(LocationOptCtrl)}.{NameOf(ResetOriginCommand_Execute)} START")
        ' Reset is blocked in modal mode just like the pick commands.
        If TryCast(Window.GetWindow(Me), EditLocationOpt).IsModalDialog Then
            MessageBox.Show("Function not available in current edit mode.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning)
        Else
            ' Clearing the handle to Nothing makes ResetOriginCommand_CanExecute return False
            ' afterwards, so the reset button disables itself.
            cond.OriginHandle = Nothing
            DwgTools.RefreshLocationOptLabel(cond.LocationOpt)
        End If
        LogService._logger.LogInformation($"{NameOf(LocationOptCtrl)}.{NameOf(ResetOriginCommand_Execute)} END")
    End Sub

    Public ReadOnly Property ResetDestinationCommand As ICommand
        Get
            Return New RelayCommand(AddressOf ResetDestinationCommand_Execute, AddressOf ResetDestinationCommand_CanExecute)
        End Get
    End Property
    ''' <summary>
    ''' Mirror of ResetOriginCommand_CanExecute for DestinationHandle, with the same False result on
    ''' a missing or mistyped DataContext.
    ''' </summary>
    Private Function ResetDestinationCommand_CanExecute(obj As Object) As Boolean
        Try
            Dim cond As LocationOptCond = TryCast(DataContext, LocationOptCond)
            If String.IsNullOrEmpty(cond.DestinationHandle) Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            LogService._logger.LogWarning($"Error Details: {ex.Message} | StackTrace: {ex.StackTrace}")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Mirror of ResetOriginCommand_Execute: blocked in modal mode, otherwise clears
    ''' DestinationHandle and refreshes the label.
    ''' </summary>
    Private Sub ResetDestinationCommand_Execute(cond As LocationOptCond)
        LogService._logger.LogInformation($"{NameOf(LocationOptCtrl)}.{NameOf(ResetDestinationCommand_Execute)} START")
        If TryCast(Window.GetWindow(Me), EditLocationOpt).IsModalDialog Then
            MessageBox.Show("Function not available in current edit mode.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning)
        Else
            cond.DestinationHandle = Nothing
            DwgTools.RefreshLocationOptLabel(cond.LocationOpt)
        End If
        LogService._logger.LogInformation($"{NameOf(LocationOptCtrl)}.{NameOf(ResetDestinationCommand_Execute)} END")
    End Sub

    '################ Commands End

End Class
End Namespace
