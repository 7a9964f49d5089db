/*
 * Bundles the Revit UI application handles, the active Document, a project directory and
 * ProjectSettings into one object with settable properties.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common.Models;
using System.IO;

namespace GarbeRen.Revit
{
    internal class MultiFamilySolveContext
    {
        public UIApplication App { get; set; }
        public UIApplication UiApp { get; set; }
        public Document Doc { get; set; }
        public DirectoryInfo ProjectDir { get; set; }
        public ProjectSettings Settings { get; set; }
    }
}
