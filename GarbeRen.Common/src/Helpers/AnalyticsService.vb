' Shared front for an analytics service: Initialize stores one implementation, every call forwards
' to it, and Shutdown releases it. Before Initialize or after Shutdown each call does nothing, so
' code can report events without checking first.
Imports System.Collections.Generic

Namespace Helpers
''' <summary>
''' Wrapper class to allow use of analytics service.
''' </summary>
Public Class AnalyticsService
    ''' <summary>
    ''' Calling Initialize again replaces the held service; the earlier one is not shut down here.
    ''' </summary>
    Private Shared _instance As IAnalyticsService

    Public Shared Sub Initialize(service As IAnalyticsService)
        _instance = service
    End Sub

    Public Shared ReadOnly Property IsInitialized As Boolean
        Get
            Return _instance IsNot Nothing
        End Get
    End Property

    Public Shared Sub CaptureEvent(eventName As String, Optional properties As Dictionary(Of String, String) = Nothing)
        If _instance IsNot Nothing Then
            _instance.CaptureEvent(eventName, properties)
        End If
    End Sub

    Public Shared Sub GroupIdentify(groupType As String, groupKey As String, Optional groupProperties As Dictionary(Of String, String) = Nothing)
        If _instance IsNot Nothing Then
            _instance.GroupIdentify(groupType, groupKey, groupProperties)
        End If
    End Sub

    Public Shared Function FlushAsync() As System.Threading.Tasks.Task
        If _instance IsNot Nothing Then
            Return _instance.FlushAsync()
        End If
        ' A completed task lets callers await FlushAsync whether or not a service is set.
        Return System.Threading.Tasks.Task.CompletedTask
    End Function

    Public Shared Sub Shutdown()
        If _instance IsNot Nothing Then
            _instance.Shutdown()
            ' Clearing the field makes IsInitialized False and turns a second Shutdown into a
            ' no-op.
            _instance = Nothing
        End If
    End Sub
End Class
End Namespace
