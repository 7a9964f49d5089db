Imports System.IO
Imports Autodesk.Aec.Project
Imports Autodesk.AutoCAD.DatabaseServices
Imports GarbeRen.Logging
Imports Microsoft.Extensions.Configuration
Imports CoreApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

' AutoCAD runs the add-in's commands one at a time on its single thread.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The add-in loaded as AutoCAD loads it. Without a licence its Initialize stops before it starts
''' the log; the tests stand behind the licence check and start the log as Initialize would.
''' </summary>
Friend Module TestProject

    Private _started As Boolean

    Sub StartAddIn()
        If _started Then Return
        ' No screen, as on a server: the licence wizard cannot open.
        Environment.SetEnvironmentVariable("DISPLAY", Nothing)
        Try
            Call New MyPlugin().Initialize()
        Catch ex As Exception
        End Try
        Dim config = New ConfigurationBuilder().SetBasePath(AppDomain.CurrentDomain.BaseDirectory).AddJsonFile("appsettings.json").Build()
        config("Logging:FileLogging:LogFilePath") = Path.Combine(Path.GetTempPath(), "garberen-acad-tests", "log.txt")
        LogService.Initialize(config, "Tests", "GarbeRen for AutoCAD", "1.0", "AutoCAD Architecture", "24.3")
        _started = True
    End Sub

    ''' <summary>
    ''' A new current project with one drawing, Elements\Floor.dwg, holding the given entities and
    ''' open as the active document.
    ''' </summary>
    Function OpenDrawing(ParamArray entities As Entity()) As Autodesk.AutoCAD.ApplicationServices.Document
        StartAddIn()
        CoreApp.DocumentManager.CloseAll()
        Dim dir = Path.Combine(Path.GetTempPath(), "garberen-acad-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(dir, "Elements"))
        Dim apj = Path.Combine(dir, "Plan.apj")
        File.WriteAllText(apj, "<Project/>")
        ProjectBaseServices.Service.ProjectManager.SetCurrentProject(apj)
        Dim dwg = Path.Combine(dir, "Elements", "Floor.dwg")
        Using db As New Database(True, True)
            Using tr = db.TransactionManager.StartTransaction()
                Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForWrite)
                For Each ent In entities
                    ms.AppendEntity(ent)
                    tr.AddNewlyCreatedDBObject(ent, True)
                Next
                tr.Commit()
            End Using
            db.SaveAs(dwg, DwgVersion.Current)
        End Using
        Return CoreApp.DocumentManager.Open(dwg)
    End Function

    ''' <summary>The entities of a drawing's model space, in drawing order.</summary>
    Function ModelSpace(db As Database, tr As Transaction) As List(Of Entity)
        Dim ms As BlockTableRecord = tr.GetObject(SymbolUtilityServices.GetBlockModelSpaceId(db), OpenMode.ForRead)
        Return ms.Cast(Of ObjectId).Select(Function(id) CType(tr.GetObject(id, OpenMode.ForRead), Entity)).ToList()
    End Function
End Module
