Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports Autodesk.Aec.Project
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports GarbeRen.Logging
Imports Microsoft.Extensions.Configuration
Imports AcadApp = Autodesk.AutoCAD.ApplicationServices.Application
Imports CoreApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

''' <summary>
''' Does for the GarbeRen add-ins what AutoCAD does, on the AutoCAD stand-ins: with a project and one
''' of its drawings open, it loads each add-in assembly, starts it through its IExtensionApplication,
''' and runs commands by their CommandMethod names on the active document. Each command is followed
''' by the answers to its prompts, as in a script: ALL (select every entity), LAST (pick the last
''' entity), x,y (a point), ESC (cancel) or a word (a keyword or text).
''' Usage: AcadHost.exe [command [answer ...] ...]
''' </summary>
Module Program

    ReadOnly AddIns As String() = {"GarbeRen.Acad.dll", "GarbeRen.Acad.BP2LSA.dll", "GarbeRen.Acad.SSM.dll"}
    ReadOnly DefaultScript As String() = {"tortetorSettings", "tortetorShowObjectExtents", "ALL", "tortetorDontMirror", "100,0", "140,30",
                                          "tortetorAddAllOptionLabels", "tortetorServer", "tortetorBP2LSA", "tortetorQuickSheets"}
    ReadOnly Commands As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
    ReadOnly CommandObjects As New Dictionary(Of Type, Object)

    Function Main(args As String()) As Integer
        Dim dir = AppDomain.CurrentDomain.BaseDirectory
        OpenProjectDrawing()
        For Each name In AddIns
            Load(Path.Combine(dir, name))
        Next
        Console.WriteLine($"{Commands.Count} commands registered; partial menus loaded: {AcadApp.LoadedPartialMenus.Count}")

        ' Without a licence, Initialize ends before it starts the log. The commands are tried from
        ' behind the licence check: the host starts the log from the add-in's appsettings.json, as
        ' Initialize would have, and passes no licence check.
        Dim config = New ConfigurationBuilder().SetBasePath(dir).AddJsonFile("appsettings.json", False, False).Build()
        config("Logging:FileLogging:LogFilePath") = Path.Combine(Path.GetTempPath(), "GarbeRen", "AcadHost.log")
        LogService.Initialize(config, "GarbeRen", "GarbeRen for AutoCAD", "1.0", "AutoCAD Architecture", CoreApp.Version.ToString())

        Dim script = If(args.Length > 0, args, DefaultScript)
        Dim i = 0
        While i < script.Length
            Dim name = script(i)
            i += 1
            Dim answers As New List(Of String)
            While i < script.Length AndAlso Not Commands.ContainsKey(script(i))
                answers.Add(script(i))
                i += 1
            End While
            RunCommand(name, answers)
        End While
        Return 0
    End Function

    ''' <summary>
    ''' A project Plan.apj with one drawing, Elements\Floor.dwg (two lines and a closed polyline),
    ''' made current and open as the active document.
    ''' </summary>
    Sub OpenProjectDrawing()
        Dim projectDir = Path.Combine(Path.GetTempPath(), "GarbeRen", "AcadHost", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(projectDir, "Elements"))
        Dim apj = Path.Combine(projectDir, "Plan.apj")
        File.WriteAllText(apj, "<Project/>")
        ProjectBaseServices.Service.ProjectManager.SetCurrentProject(apj)

        Dim dwg = Path.Combine(projectDir, "Elements", "Floor.dwg")
        Using db As New Database(True, True)
            Using tr = db.TransactionManager.StartTransaction()
                Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForWrite)
                Dim pl As New Polyline()
                For Each p In {New Point2d(0, 0), New Point2d(40, 0), New Point2d(40, 20), New Point2d(0, 20)}
                    pl.AddVertexAt(pl.NumberOfVertices, p, 0, 0, 0)
                Next
                pl.Closed = True
                For Each ent As Entity In {New Line(New Point3d(0, 0, 0), New Point3d(30, 0, 0)), New Line(New Point3d(0, 10, 0), New Point3d(30, 25, 0)), pl}
                    ms.AppendEntity(ent)
                    tr.AddNewlyCreatedDBObject(ent, True)
                Next
                tr.Commit()
            End Using
            db.SaveAs(dwg, DwgVersion.Current)
        End Using
        CoreApp.DocumentManager.Open(dwg)
        Console.WriteLine($"Project {apj}, drawing {dwg} open")
    End Sub

    ''' <summary>
    ''' Loads an add-in, registers its commands and calls Initialize on its IExtensionApplication.
    ''' </summary>
    Sub Load(file As String)
        Dim asm = Assembly.LoadFrom(file)
        Dim types As Type()
        Try
            types = asm.GetTypes()
        Catch ex As ReflectionTypeLoadException
            types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
        End Try
        Dim starts As New List(Of Type)
        For Each t In types
            Try
                If GetType(IExtensionApplication).IsAssignableFrom(t) AndAlso Not t.IsAbstract Then starts.Add(t)
                For Each m In t.GetMethods(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static)
                    For Each a As CommandMethodAttribute In m.GetCustomAttributes(GetType(CommandMethodAttribute), False)
                        Commands(a.GlobalName) = m
                    Next
                Next
            Catch ex As TypeLoadException
                ' A window type whose WPF parts are missing here holds no commands.
            End Try
        Next
        For Each t In starts
            Dim app = CType(Activator.CreateInstance(t), IExtensionApplication)
            Try
                app.Initialize()
                Console.WriteLine($"{Path.GetFileName(file)}: {t.Name}.Initialize completed")
            Catch ex As System.Exception
                Console.WriteLine($"{Path.GetFileName(file)}: {t.Name}.Initialize stopped: {ex.GetType().FullName}: {ex.Message}")
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Runs one command as AutoCAD dispatches it: an instance command on the command class's object
    ''' for the active document, after queueing the answers to its prompts.
    ''' </summary>
    Sub RunCommand(name As String, answers As List(Of String))
        Console.WriteLine($"> {name} {String.Join(" ", answers)}")
        Dim m As MethodInfo = Nothing
        If Not Commands.TryGetValue(name, m) Then
            Console.WriteLine("  Unknown command")
            Return
        End If
        Dim doc = CoreApp.DocumentManager.MdiActiveDocument
        Dim ed = doc.Editor
        ed.PreparedResults.Clear()
        For Each word In answers
            ed.PreparedResults.Enqueue(Answer(word, doc.Database))
        Next
        Dim entitiesBefore = ModelSpace(doc.Database).Count
        Dim messagesBefore = ed.Messages.Count
        Dim commandsBefore = doc.CommandLog.Count

        Dim target As Object = Nothing
        If Not m.IsStatic AndAlso Not CommandObjects.TryGetValue(m.DeclaringType, target) Then
            target = Activator.CreateInstance(m.DeclaringType)
            CommandObjects(m.DeclaringType) = target
        End If
        Try
            m.Invoke(target, Nothing)
            Console.WriteLine("  completed")
        Catch ex As TargetInvocationException
            Console.WriteLine($"  stopped: {ex.InnerException.GetType().Name}: {ex.InnerException.Message}")
        End Try

        Console.WriteLine($"  model space: {entitiesBefore} -> {ModelSpace(doc.Database).Count} entities")
        For Each msg In ed.Messages.Skip(messagesBefore)
            Console.WriteLine($"  command line: {msg.Trim()}")
        Next
        For Each cmd In doc.CommandLog.Skip(commandsBefore)
            Console.WriteLine($"  sent: {cmd.Trim()}")
        Next
    End Sub

    Function Answer(word As String, db As Database) As PromptResult
        Select Case word.ToUpperInvariant()
            Case "ALL"
                Return New PromptSelectionResult(PromptStatus.OK, SelectionSet.FromObjectIds(ModelSpace(db).ToArray()))
            Case "LAST"
                Return New PromptEntityResult(PromptStatus.OK, ModelSpace(db).Last())
            Case "ESC"
                Return New PromptResult(PromptStatus.Cancel)
        End Select
        Dim xy = word.Split(","c)
        Dim x, y As Double
        If xy.Length = 2 AndAlso Double.TryParse(xy(0), NumberStyles.Float, CultureInfo.InvariantCulture, x) AndAlso Double.TryParse(xy(1), NumberStyles.Float, CultureInfo.InvariantCulture, y) Then
            Return New PromptPointResult(PromptStatus.OK, New Point3d(x, y, 0))
        End If
        Return New PromptResult(PromptStatus.OK, word)
    End Function

    Function ModelSpace(db As Database) As List(Of ObjectId)
        Dim ids As New List(Of ObjectId)
        Using tr = db.TransactionManager.StartTransaction()
            Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForRead)
            For Each id As ObjectId In ms
                If Not id.IsErased Then ids.Add(id)
            Next
        End Using
        Return ids
    End Function

End Module
