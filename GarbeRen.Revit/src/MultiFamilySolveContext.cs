/*
 * Groups the Revit UI application, open document, project directory and project settings as
 * settable properties, none of which the constructor fills.
 */
using System.IO;

using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

using GarbeRen.Common.Models;

namespace GarbeRen.Revit;

internal class MultiFamilySolveContext
{
    public MultiFamilySolveContext()
    {

    }

    /// <summary>
    /// Declared nullable, unlike UiApp, though both hold a UIApplication.
    /// </summary>
    public UIApplication? App { get; set; }

    public UIApplication UiApp { get; set; }

    public Document Doc { get; set; }

    public DirectoryInfo ProjectDir { get; set; }

    public ProjectSettings Settings { get; set; }
}
