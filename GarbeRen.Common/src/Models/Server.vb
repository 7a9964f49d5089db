' Registers a server as an XML file in a shared dispatch-queue folder, and reads, refreshes and
' removes those files, so any process can see which servers exist, which are authorized and which
' have gone quiet. Create writes the file at once, UpdateLastUpdated and UpdateIsAuthorized
' rewrite it whole, and StopServer and DeleteInactiveServers delete it. Files are named
' SERVER_FILE_PREFIX plus the Id plus .xml, and every lookup rebuilds that name, so the Id must
' not change after creation. Read failures yield Nothing and are skipped; write failures are only
' logged.
Imports System.Runtime.Serialization
Imports System.IO
Imports System.Xml

Namespace Models
<DataContract>
Public Class Server

#Region "Constants"
	Public Const SERVER_FILE_PREFIX As String = "garberen.server."
#End Region

#Region "Properties"
	<DataMember>
	Private Property Id As String
		Get
			Return _id
		End Get
		Set(value As String)
			_id = value
		End Set
	End Property
	Private _id As String

	''' <summary>
	''' ServerType itself is not serialized, so this string carries it. The getter fills the string
	''' from ServerType the first time it is read, which happens when the serializer writes the
	''' object.
	''' </summary>
	<DataMember>
	Public Property ServerTypeString As String
		Get
			If String.IsNullOrEmpty(_serverTypeString) Then
				_serverTypeString = ServerType.ToString()
			End If
			Return _serverTypeString
		End Get
		Set(value As String)
			_serverTypeString = value
		End Set
	End Property
	Private _serverTypeString As String

	<IgnoreDataMember>
	Public ReadOnly Property ServerType As ServerType

	<DataMember>
	Public Property LastUpdated As DateTime

	<DataMember>
	Public Property IsAuthorized As Boolean

	''' <summary>
	''' Stored in the file so that a deserialized instance knows which folder to rewrite or delete
	''' its file in.
	''' </summary>
	<DataMember>
	Private Property DispatchQueuePath As String

	<IgnoreDataMember>
	Private Property DispatchQueue As DirectoryInfo
		Get
			Return New DirectoryInfo(DispatchQueuePath)
		End Get
		Set(value As DirectoryInfo)
			DispatchQueuePath = value.FullName
		End Set
	End Property
#End Region

#Region "Methods (instantiations)"
	''' <summary>
	''' Private, so instances come only from Create or from deserialization. The file is written
	''' before the constructor returns, and a write failure still leaves a usable object with no
	''' file on disk.
	''' </summary>
	Private Sub New(serverType As ServerType, dirDispatchQueue As DirectoryInfo)
		Me.ID = Guid.NewGuid().ToString
		Me._ServerType = serverType
		Me.LastUpdated = DateTime.Now
		Me.IsAuthorized = False
		Me.DispatchQueue = dirDispatchQueue
		Me.SerializeToFile()
	End Sub
#End Region

#Region "Methods (other)"
	Public Shared Function Create(dirDispatchQueue As DirectoryInfo, Optional serverType As ServerType = ServerType.Revit) As Server
		Return New Server(serverType, dirDispatchQueue)
	End Function

	Public Shared Function GetServer(dirDispatchQueue As DirectoryInfo, id As String) As Server
		Dim file As New FileInfo(Path.Combine(dirDispatchQueue.FullName, $"{SERVER_FILE_PREFIX}{id}.xml"))
		If file.Exists Then
			Return DeserializeFromFile(file)
		Else
			Return Nothing
		End If
	End Function

	Public Shared Function GetServers(dirDispatchQueue As DirectoryInfo) As List(Of Server)
		Dim ssc As New List(Of Server)
		Dim files As FileInfo() = dirDispatchQueue.GetFiles($"{SERVER_FILE_PREFIX}*.xml")
		For Each file As FileInfo In files
			Dim s As Server = DeserializeFromFile(file)
			If s IsNot Nothing Then
				ssc.Add(s)
			End If
		Next
		Return ssc
	End Function

	Private Shared Function DeserializeFromFile(file As FileInfo) As Server
		Try
			Dim serializer As New DataContractSerializer(GetType(Server))
			Using reader As XmlReader = XmlReader.Create(file.FullName)
				Dim serversc As Server = serializer.ReadObject(reader)
				' The serializer does not run constructors and skips ServerType, so the enum is
				' restored here from the stored string. An unknown string makes Enum.Parse throw,
				' which the Catch turns into Nothing.
				Dim newtype As ServerType = [Enum].Parse(GetType(ServerType), serversc.ServerTypeString)
				serversc._ServerType = newtype
				Return serversc
			End Using
		Catch ex As Exception
			Console.WriteLine($"Error occurred during deserialization: {ex.Message}")
			Return Nothing
		End Try
	End Function

	Private Sub SerializeToFile()
		Try
			Dim serializer As New DataContractSerializer(GetType(Server))
			Dim settings As New XmlWriterSettings() With {.Indent = True}
			Using writer As XmlWriter = XmlWriter.Create(Path.Combine(DispatchQueue.FullName, $"{SERVER_FILE_PREFIX}{Me.ID}.xml"))
				serializer.WriteObject(writer, Me)
			End Using
		Catch ex As Exception
			Console.WriteLine($"Error occurred during serialization: {ex.Message}")
		End Try
	End Sub

	Public Sub UpdateLastUpdated()
		Me.LastUpdated = DateTime.Now
		Me.SerializeToFile()
	End Sub

	Public Sub UpdateIsAuthorized(isAuthorized As Boolean)
		Me.IsAuthorized = isAuthorized
		Me.SerializeToFile()
	End Sub

	Public Sub StopServer()
		Me.DeleteServerFile(Me.DispatchQueue, Me.ID)
	End Sub

	Public Shared Function AreAnyServersAuthorized(dirDispatchQueue As DirectoryInfo) As Boolean
		Return GetServers(dirDispatchQueue).Any(Function(s) s.IsAuthorized)
	End Function

	Public Shared Sub DeleteInactiveServers(dirDispatchQueue As DirectoryInfo, hours As Integer)
		Dim ssc As List(Of Server) = GetServers(dirDispatchQueue)
		For Each serversc In ssc
			' A server counts as inactive when its last update is older than the cutoff. Example:
			' hours = 24 and LastUpdated 30 hours ago gives LastUpdated < now minus 24 hours, so
			' its file is deleted.
			If serversc.LastUpdated < DateTime.Now.AddHours(-hours) Then
				Dim maxAttempts As Integer = 3
				Dim attempts As Integer = 0
				' IO errors are retried up to three times with a one-second pause between
				' attempts. Any other error ends the attempts for this server only, and the loop
				' moves on to the next one.
				While attempts < maxAttempts
					Try
						serversc.DeleteServerFile(dirDispatchQueue, serversc.ID)
						Exit While
					Catch ex As IO.IOException
						attempts += 1
						Console.WriteLine($"Attempt {attempts} to delete server file failed: {ex.Message}")
						If attempts < maxAttempts Then
							System.Threading.Thread.Sleep(1000)
						Else
							Console.WriteLine("Max attempts reached. Could not delete server file.")
						End If
					Catch ex As Exception
						Console.WriteLine($"Error occurred while deleting server file: {ex.Message}")
						Exit While
					End Try
				End While
			End If
		Next
	End Sub
	Private Sub DeleteServerFile(dirDispatchQueue As DirectoryInfo, id As String)
		Dim serverFile As FileInfo = New FileInfo(Path.Combine(dirDispatchQueue.FullName, $"{SERVER_FILE_PREFIX}{id}.xml"))
		' A missing file is skipped, so calling this twice does nothing the second time.
		If serverFile.Exists Then
			serverFile.Delete()
		End If
	End Sub
#End Region

End Class
End Namespace
