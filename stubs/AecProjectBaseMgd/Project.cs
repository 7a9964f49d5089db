// Stand-in for AecProjectBaseMgd.dll, namespace Autodesk.Aec.Project (AutoCAD Architecture managed API):
// the project manager and projects. A project is its .apj file and the folder beside it; its drawings are
// the .dwg files under the category folders (Constructs, Elements, Views, Sheets), found on disk.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.Aec.Project
{
    public enum FileCategory
    {
        None = 0, Construct, Element, View, Sheet, Section, Building, XOption, Systems, Elements, Views, Sheets, SheetBase,
        Model, MaterialFile, Imports, DrawingFile, ViewFile
    }

    public sealed class ProjectFileName
    {
        internal ProjectFileName(string path) { Path = path ?? ""; }
        public string Path { get; }
        public string Location => System.IO.Path.GetDirectoryName(Path) ?? "";
        public string Name => System.IO.Path.GetFileNameWithoutExtension(Path);
        public override string ToString() => Path;
    }

    [Serializable]
    public class ProjectLevel
    {
        public ProjectLevel() { }
        public ProjectLevel(string name, double elevation, double floorToFloorHeight) { Name = name; Elevation = elevation; FloorToFloorHeight = floorToFloorHeight; }
        public string Name { get; set; } = "";
        public string Description { get; set; } = "";
        public double Elevation { get; set; }
        public double FloorToFloorHeight { get; set; }
        public string Id { get; set; } = Guid.NewGuid().ToString();
        public override string ToString() => Name;
    }

    [Serializable]
    public class ProjectDivision
    {
        public string Name { get; set; } = "";
        public string Description { get; set; } = "";
        public string Id { get; set; } = Guid.NewGuid().ToString();
    }

    public class ProjectConfiguration
    {
        public List<ProjectLevel> Levels { get; } = new List<ProjectLevel>();
        public List<ProjectDivision> Divisions { get; } = new List<ProjectDivision>();
    }

    /// <summary>A drawing of a project.</summary>
    public class ProjectFile
    {
        public ProjectFile() { }
        internal ProjectFile(Project project, string fullPath)
        {
            Project = project;
            DrawingFullPath = Path.GetFullPath(fullPath);
            Category = project.GetCategory(fullPath);
            FileCategory = project.CategoryOf(Category);
        }
        public Project Project { get; }
        public string DrawingFullPath { get; set; } = "";
        public string FileName => Path.GetFileNameWithoutExtension(DrawingFullPath);
        public string Name => FileName;
        public string Description { get; set; } = "";
        public string Category { get; set; } = "";
        public FileCategory FileCategory { get; set; }
        public string DrawingLogicalPath => string.IsNullOrEmpty(Category) ? FileName : Category + "\\" + FileName;
        public string CategoryFullPath => Project == null ? Path.GetDirectoryName(DrawingFullPath) : Project.GetFullPath(Category);
        public bool IsOpened => Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.Cast<Autodesk.AutoCAD.ApplicationServices.Document>()
            .Any(d => string.Equals(d.Name, DrawingFullPath, StringComparison.OrdinalIgnoreCase));
        public override string ToString() => DrawingLogicalPath;
    }

    /// <summary>An open project: its folder, category folders and drawings.</summary>
    public class Project : IDisposable
    {
        private static readonly (FileCategory cat, string folder)[] Folders =
        {
            (FileCategory.Construct, "Constructs"), (FileCategory.Systems, "Constructs"), (FileCategory.Building, "Constructs"),
            (FileCategory.Element, "Elements"), (FileCategory.Elements, "Elements"),
            (FileCategory.View, "Views"), (FileCategory.Views, "Views"), (FileCategory.ViewFile, "Views"), (FileCategory.Section, "Views"),
            (FileCategory.Sheet, "Sheets"), (FileCategory.Sheets, "Sheets"), (FileCategory.SheetBase, "Sheets"),
        };

        internal Project(string apjPath)
        {
            FileName = Path.GetFullPath(apjPath);
            Root = Path.GetDirectoryName(FileName);
        }
        public string FileName { get; }
        public string Root { get; }
        public string Name => Path.GetFileNameWithoutExtension(FileName);
        public string Number { get; set; } = "";
        public string Description { get; set; } = "";
        public ProjectConfiguration Configuration { get; } = new ProjectConfiguration();
        public string ConstructCategory => GetCategoryString(FileCategory.Construct);
        public string SystemCategory => GetCategoryString(FileCategory.Systems);
        public string ElementCategory => GetCategoryString(FileCategory.Element);
        public string ViewCategory => GetCategoryString(FileCategory.View);
        public string SheetCategory => GetCategoryString(FileCategory.Sheet);

        public string GetCategoryString(FileCategory category) => Folders.FirstOrDefault(f => f.cat == category).folder ?? "";
        internal FileCategory CategoryOf(string category)
        {
            var top = (category ?? "").Split('\\', '/')[0];
            switch (top.ToLowerInvariant())
            {
                case "constructs": return FileCategory.Construct;
                case "elements": return FileCategory.Element;
                case "views": return FileCategory.View;
                case "sheets": return FileCategory.Sheet;
                default: return FileCategory.None;
            }
        }

        /// <summary>Full path of a category (a path relative to the project folder).</summary>
        public string GetFullPath(string category) =>
            string.IsNullOrEmpty(category) ? Root : Path.GetFullPath(Path.Combine(Root, category.Replace('\\', Path.DirectorySeparatorChar).TrimStart(Path.DirectorySeparatorChar)));

        /// <summary>The category (relative path) of a folder under the project.</summary>
        public string GetCategoryRelativePath(string fullPath)
        {
            var full = Path.GetFullPath(fullPath).TrimEnd(Path.DirectorySeparatorChar);
            var root = Root.TrimEnd(Path.DirectorySeparatorChar);
            if (!full.StartsWith(root, StringComparison.OrdinalIgnoreCase)) return "";
            return full.Substring(root.Length).TrimStart(Path.DirectorySeparatorChar).Replace(Path.DirectorySeparatorChar, '\\');
        }
        /// <summary>The category of a drawing (its folder relative to the project).</summary>
        public string GetCategory(string fileName) => GetCategoryRelativePath(Path.GetDirectoryName(Path.GetFullPath(fileName)));

        public bool CategoryExists(string category) => Directory.Exists(GetFullPath(category));
        public void AddCategory(string category) => Directory.CreateDirectory(GetFullPath(category));
        public void AddCategory(string parentCategory, string name) => AddCategory(string.IsNullOrEmpty(parentCategory) ? name : parentCategory + "\\" + name);

        public bool FileBelongToProject(string fileName)
        {
            var full = Path.GetFullPath(fileName);
            return full.StartsWith(Root + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
                   && CategoryOf(GetCategory(full)) != FileCategory.None;
        }
        public bool FileBelongToProject(Database db) => db != null && !string.IsNullOrEmpty(db.Filename) && FileBelongToProject(db.Filename);

        public ProjectFile GetFile(string fileName)
        {
            if (string.IsNullOrEmpty(fileName) || !FileBelongToProject(fileName) || !File.Exists(fileName)) return null;
            return new ProjectFile(this, fileName);
        }
        public ProjectFile GetFile(Database db) => db == null ? null : GetFile(db.Filename);

        private IEnumerable<string> Drawings(string dir, bool sub) =>
            Directory.Exists(dir) ? Directory.GetFiles(dir, "*.dwg", sub ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly).OrderBy(f => f, StringComparer.OrdinalIgnoreCase) : Enumerable.Empty<string>();

        public ProjectFile[] GetFiles(FileCategory category) => GetFiles(GetCategoryString(category), true);
        public ProjectFile[] GetFiles(string category, bool includeSubCategories) =>
            Drawings(GetFullPath(category), includeSubCategories).Select(f => new ProjectFile(this, f)).ToArray();
        public ProjectFile[] GetAllFiles() =>
            new[] { "Constructs", "Elements", "Views", "Sheets" }.SelectMany(c => GetFiles(c, true)).ToArray();
        public ProjectFile[] GetSheets(bool includeSubCategories) => GetFiles(GetCategoryString(FileCategory.Sheet), includeSubCategories);

        public ProjectFile AddFile(string sourceFile, string category)
        {
            var dir = GetFullPath(category);
            Directory.CreateDirectory(dir);
            var target = Path.Combine(dir, Path.GetFileName(sourceFile));
            if (!string.Equals(Path.GetFullPath(sourceFile), target, StringComparison.OrdinalIgnoreCase)) File.Copy(sourceFile, target, true);
            return new ProjectFile(this, target);
        }
        public ProjectFile CopyFile(ProjectFile source, string category, string newName)
        {
            var dir = GetFullPath(category);
            Directory.CreateDirectory(dir);
            var target = Path.Combine(dir, (string.IsNullOrEmpty(newName) ? source.FileName : newName) + ".dwg");
            File.Copy(source.DrawingFullPath, target, true);
            return new ProjectFile(this, target);
        }
        public ProjectFile CopyFile(string sourceFile, string category, string newName) => CopyFile(new ProjectFile(this, sourceFile), category, newName);
        public void RemoveFile(ProjectFile file) { if (File.Exists(file.DrawingFullPath)) File.Delete(file.DrawingFullPath); }
        public void RemoveSheet(string category, string name)
        {
            var f = Path.Combine(GetFullPath(category), name + ".dwg");
            if (File.Exists(f)) File.Delete(f);
        }
        public void Refresh() { }
        public void Save() { }
        public void Close() { }
        public void Dispose() { }
    }

    /// <summary>Opens projects and knows the current one.</summary>
    public class ProjectBaseManager
    {
        private readonly Dictionary<string, Project> _open = new Dictionary<string, Project>(StringComparer.OrdinalIgnoreCase);
        private string _current;
        public bool HasCurrentProject => !string.IsNullOrEmpty(_current);
        public ProjectFileName CurrentProjectFileName => new ProjectFileName(_current);
        public Project CurrentProject => HasCurrentProject ? OpenProject(OpenMode.ForRead, _current) : null;
        public event EventHandler CurrentProjectChanged;

        /// <summary>Makes a project (.apj file) the current one, as AECSETCURRENTPROJECT does.</summary>
        public void SetCurrentProject(string projectFileName)
        {
            _current = string.IsNullOrEmpty(projectFileName) ? null : Path.GetFullPath(projectFileName);
            CurrentProjectChanged?.Invoke(this, EventArgs.Empty);
        }
        public void CloseCurrentProject() => SetCurrentProject(null);

        public Project OpenProject(OpenMode mode, string projectFileName) => OpenProject(mode, projectFileName, false);
        public Project OpenProject(OpenMode mode, string projectFileName, bool setAsCurrent)
        {
            if (string.IsNullOrEmpty(projectFileName) || !File.Exists(projectFileName))
                throw new Autodesk.AutoCAD.Runtime.Exception(Autodesk.AutoCAD.Runtime.ErrorStatus.FileNotFound, projectFileName);
            var full = Path.GetFullPath(projectFileName);
            if (!_open.TryGetValue(full, out var p)) { p = new Project(full); _open[full] = p; }
            if (setAsCurrent) SetCurrentProject(full);
            return p;
        }
    }

    public sealed class ProjectBaseServices
    {
        private ProjectBaseServices() { }
        public static ProjectBaseServices Service { get; } = new ProjectBaseServices();
        public ProjectBaseManager ProjectManager { get; } = new ProjectBaseManager();
    }
}

