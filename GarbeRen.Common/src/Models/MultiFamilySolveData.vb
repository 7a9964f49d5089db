' Holds the settings for one multifamily solve as a flat set of settable properties, each given a
' starting value so a new instance is ready to use. Strings start empty, most flags start False,
' and the unit list starts empty rather than Nothing. Nothing in the class checks or links the
' values, so any rule between them, such as which output formats may be combined, has to be kept
' by whatever code fills the object.
Namespace Models
Public Class MultiFamilySolveData
    Public Property AssemblyTemplate As String = String.Empty
    ''' <summary>
    ''' Defaults to True, unlike every other Boolean property in this class, which starts False.
    ''' </summary>
    Public Property IsAutoAssemble As Boolean = True
    Public Property IsMetric As Boolean = False

    ' General data for the job

    Public Property GeneralJobLocation As String = String.Empty
    Public Property GeneralJobName As String = String.Empty
    Public Property GeneralOutputLocation As String = String.Empty
    Public Property GeneralOutputName As String = String.Empty
    Public Property GeneralIsOutPutLocationCustom As Boolean = False
    Public Property GeneralIsOutPutNameCustom As Boolean = False
    Public Property GeneralEmailRecipient As String = String.Empty
    Public Property GeneralIsDWF As Boolean = False
    Public Property GeneralIsDWFx As Boolean = False
    Public Property GeneralIsPDF As Boolean = False
    Public Property GeneralIsSolveOnLspRemote As Boolean = False
    Public Property GeneralIsJobPriorityHigh As Boolean = False
    Public Property GeneralClientName As String = String.Empty
    Public Property GeneralProjectAddress As String = String.Empty
    Public Property GeneralSubdivision As String = String.Empty
    Public Property GeneralLotNumber As String = String.Empty
    Public Property GeneralIsFBX As Boolean = False
    Public Property GeneralIsIFC As Boolean = False
    Public Property GeneralIsConnect As Boolean = False
    Public Property GeneralIsMirrorProject As Boolean = False
    Public Property GeneralIsSolveRoutines As Boolean = False
    Public Property GeneralIsUploadToCloud As Boolean = False

    ' Unit-specific data
    Public Property Units As New List(Of MultiFamilyUnitData)
    ''' <summary>
    ''' Evaluated when the instance is constructed, so it holds the local creation time until
    ''' something assigns a different value.
    ''' </summary>
    Public Property SolveDate As DateTime = Date.Now
    Public Property Version As Integer = 1
    ''' <summary>
    ''' Starts as "Local"; any other origin must be assigned explicitly.
    ''' </summary>
    Public Property SolveOrigin As String = "Local"

End Class
End Namespace
