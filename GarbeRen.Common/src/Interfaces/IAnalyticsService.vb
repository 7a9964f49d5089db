Imports System.Collections.Generic
Imports System.Threading.Tasks

Namespace Interfaces

    ''' <summary>
    ''' The analytics client that Helpers.AnalyticsService passes its calls to.
    ''' </summary>
    Public Interface IAnalyticsService
        Sub CaptureEvent(eventName As String, properties As Dictionary(Of String, String))
        Sub GroupIdentify(groupType As String, groupKey As String, groupProperties As Dictionary(Of String, String))
        Function FlushAsync() As Task
        Sub Shutdown()
    End Interface

End Namespace
