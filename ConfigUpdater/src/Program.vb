Imports System.IO
Imports System.Xml

Module Program
    ' Main entry point for the application
    Sub Main(args As String())
        ' Ensure correct parameters
        If args.Length <> 2 Then
            Console.WriteLine("Usage: ConfigUpdater.exe <acadConfigPath> <dllConfigPath>")
            Environment.Exit(1)
        End If

        Dim acadConfigPath As String = args(0)
        Dim dllConfigPath As String = args(1)

        ' Errors inside ModifyAcadConfig are printed there and passed on, so this handler sets
        ' exit code 1.
        Try
            ModifyAcadConfig(acadConfigPath, dllConfigPath)
        Catch ex As Exception
            Console.WriteLine($"Error: {ex.Message}")
            Environment.Exit(1)
        End Try
    End Sub

    ' Secure method to load XML
    Private Function LoadSecureXml(filePath As String) As XmlDocument
        If Not File.Exists(filePath) Then
            Throw New ArgumentException($"File not found: {filePath}")
        End If

        ' A file with a DOCTYPE fails to load, and no external resources are fetched.
        Dim settings As New XmlReaderSettings() With {
            .DtdProcessing = DtdProcessing.Prohibit,
            .XmlResolver = Nothing
        }

        Dim doc As New XmlDocument
        Using reader As XmlReader = XmlReader.Create(filePath, settings)
            doc.Load(reader)
        End Using

        Return doc
    End Function

    ' Method to modify Acad.exe.config
    Public Sub ModifyAcadConfig(acadConfigPath As String, dllConfigPath As String)
        Try
            ' Load Acad.exe.config
            Dim acadConfigDoc As XmlDocument = LoadSecureXml(acadConfigPath)

            ' Load the DLL config
            Dim dllConfigDoc As XmlDocument = LoadSecureXml(dllConfigPath)

            ' Setup namespace manager for Acad.exe.config
            Dim acadNsMgr As New XmlNamespaceManager(acadConfigDoc.NameTable)
            ' Binding elements live in this namespace, and XPath without a prefix matches only
            ' unqualified elements.
            acadNsMgr.AddNamespace("asm", "urn:schemas-microsoft-com:asm.v1")

            ' Locate assemblyBinding node in Acad.exe.config
            Dim acadAssemblyBinding As XmlNode = acadConfigDoc.SelectSingleNode("//asm:assemblyBinding", acadNsMgr)
            If acadAssemblyBinding Is Nothing Then
                ' Create assemblyBinding if it does not exist
                acadAssemblyBinding = acadConfigDoc.CreateElement("assemblyBinding", "urn:schemas-microsoft-com:asm.v1")
                ' The runtime element itself is unqualified in config files, so no prefix is used
                ' here.
                Dim runtimeNode As XmlNode = acadConfigDoc.SelectSingleNode("//runtime")
                If runtimeNode IsNot Nothing Then
                    runtimeNode.AppendChild(acadAssemblyBinding)
                Else
                    Console.WriteLine("Runtime node not found in Acad.exe.config")
                    Exit Sub
                End If
            End If

            ' Setup namespace manager for DLL config
            Dim dllNsMgr As New XmlNamespaceManager(dllConfigDoc.NameTable)
            dllNsMgr.AddNamespace("asm", "urn:schemas-microsoft-com:asm.v1")

            ' Locate assemblyBinding node in dll.config
            Dim dllAssemblyBinding As XmlNode = dllConfigDoc.SelectSingleNode("//asm:assemblyBinding", dllNsMgr)
            If dllAssemblyBinding Is Nothing Then
                ' Try without namespace for dll.config if the above selection fails
                dllAssemblyBinding = dllConfigDoc.SelectSingleNode("//assemblyBinding")
                If dllAssemblyBinding IsNot Nothing Then
                    ' Re-read its entries in the binding namespace, which the selections below and Acad.exe.config use.
                    Dim nsDoc As New XmlDocument(dllConfigDoc.NameTable)
                    nsDoc.LoadXml($"<assemblyBinding xmlns=""urn:schemas-microsoft-com:asm.v1"">{dllAssemblyBinding.InnerXml}</assemblyBinding>")
                    dllAssemblyBinding = nsDoc.DocumentElement
                End If
            End If
            If dllAssemblyBinding Is Nothing Then
                Console.WriteLine("No assemblyBinding node found in dll.config")
                Exit Sub
            End If

            ' Get all dependentAssembly nodes from dll.config
            Dim dependentAssemblies As XmlNodeList = dllAssemblyBinding.SelectNodes("asm:dependentAssembly", dllNsMgr)
            ' Returning here skips the save, so the CAD config file is untouched.
            If dependentAssemblies.Count = 0 Then
                Console.WriteLine("No dependentAssembly nodes found in dll.config")
                Exit Sub
            End If

            ' Loop through each dependentAssembly node in dll.config and add to Acad.exe.config if not present
            For Each dependentAssemblyNode As XmlNode In dependentAssemblies
                ' Get the assemblyIdentity node from the dll.config dependentAssembly
                Dim dllAssemblyIdentityNode As XmlNode = dependentAssemblyNode.SelectSingleNode("asm:assemblyIdentity", dllNsMgr)

                ' Get the assembly name from the dllAssemblyIdentityNode
                Dim assemblyName As String = dllAssemblyIdentityNode.Attributes("name").Value

                ' Check if the dependentAssembly with the same name exists in the Acad.exe.config file
                Dim acadDependentAssemblyNode As XmlNode = acadAssemblyBinding.SelectSingleNode(
                    $"asm:dependentAssembly/asm:assemblyIdentity[@name='{assemblyName}']", acadNsMgr)

                ' Entries are matched by the name attribute only, so a same-named entry with a
                ' different culture or public key token still counts as present and is updated,
                ' not added.
                If acadDependentAssemblyNode Is Nothing Then
                    ' If the node is not found, append a new dependentAssembly node to the Acad.exe.config file
                    Dim importedNode As XmlNode = acadConfigDoc.ImportNode(dependentAssemblyNode, True)
                    ' ImportNode makes a deep copy owned by the target document, which AppendChild
                    ' needs because the source node belongs to the other document.
                    acadAssemblyBinding.AppendChild(importedNode)
                Else
                    ' Update the existing node if needed
                    Dim acadBindingRedirect As XmlNode = acadDependentAssemblyNode.ParentNode.SelectSingleNode("asm:bindingRedirect", acadNsMgr)
                    Dim dllBindingRedirect As XmlNode = dependentAssemblyNode.SelectSingleNode("asm:bindingRedirect", dllNsMgr)
                    ' If either side has no bindingRedirect, the existing entry is left unchanged.
                    If acadBindingRedirect IsNot Nothing AndAlso dllBindingRedirect IsNot Nothing Then
                        ' Update newVersion and oldVersion if they are not the same
                        If acadBindingRedirect.Attributes("newVersion").Value <> dllBindingRedirect.Attributes("newVersion").Value Then
                            acadBindingRedirect.Attributes("newVersion").Value = dllBindingRedirect.Attributes("newVersion").Value
                        End If
                        If acadBindingRedirect.Attributes("oldVersion").Value <> dllBindingRedirect.Attributes("oldVersion").Value Then
                            acadBindingRedirect.Attributes("oldVersion").Value = dllBindingRedirect.Attributes("oldVersion").Value
                        End If
                    End If
                End If
            Next

            ' Save the modified Acad.exe.config file
            acadConfigDoc.Save(acadConfigPath)
            Console.WriteLine("Config merged successfully.")

        Catch exUA As UnauthorizedAccessException
            Console.WriteLine($"Access denied: {exUA.Message}")
            Throw
        Catch ex As Exception
            Console.WriteLine($"An error occurred: {ex.Message}")
            Throw
        End Try
    End Sub
End Module
