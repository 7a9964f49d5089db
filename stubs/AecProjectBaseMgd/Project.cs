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
    /// <summary>Category of a project file; Elements, Systems (constructs) and Views are 1 to 3. The callers name
    /// each of the four folders' categories two ways (Element and Elements ...): both names are one value.</summary>
    public enum FileCategory
    {
        None = 0, Elements = 1, Systems = 2, Views = 3, Sheets = 4,
        Element = Elements, Construct = Systems, View = Views, Sheet = Sheets,
        Section = 5, Building, XOption, SheetBase, Model, MaterialFile, Imports, DrawingFile, ViewFile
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
        private readonly Project _p;
        internal ProjectConfiguration(Project p) { _p = p; }
        private string Loc(string category) => _p.GetFullPath(category) + Path.DirectorySeparatorChar;
        public string ProjectLocation => _p.Root + Path.DirectorySeparatorChar;
        public string ProjectFilePath => _p.FileName;
        public string ElementLocation => Loc(_p.ElementCategory);
        public string ConstructLocation => Loc(_p.SystemCategory);
        public string ViewLocation => Loc(_p.ViewCategory);
        public string SheetLocation => Loc(_p.SheetCategory);
        public string PalettesLocation => Loc("Palettes");
        /// <summary>
        /// Levels and Divisions start empty and are not read from the .apj file, whereas a real
        /// project's configuration holds the levels and divisions defined for it.
        /// </summary>
        public List<ProjectLevel> Levels { get; } = new List<ProjectLevel>();
        public List<ProjectDivision> Divisions { get; } = new List<ProjectDivision>();
    }

    /// <summary>A drawing of a project: its category (folder relative to the project) and file name.</summary>
    public class ProjectFile
    {
        private string _fullPath;
        public ProjectFile() { }
        public ProjectFile(Project project) { Project = project; }
        internal static ProjectFile For(Project project, string fullPath) =>
            project.GetCategory(fullPath) == FileCategory.Views ? new ProjectView(project, fullPath) : new ProjectFile(project, fullPath);
        internal ProjectFile(Project project, string fullPath)
        {
            Project = project;
            _fullPath = Path.GetFullPath(fullPath);
            Category = project.GetCategoryRelativeToProject(Path.GetDirectoryName(_fullPath));
            FileName = Path.GetFileNameWithoutExtension(fullPath);
        }
        public Project Project { get; }
        /// <summary>File name without its extension.</summary>
        public string FileName { get; set; } = "";
        public string Name => FileName;
        public string Description { get; set; } = "";
        public string Category { get; set; } = "";
        public FileCategory FileCategory => Project?.CategoryOf(Category) ?? FileCategory.None;
        public string DrawingFullPath
        {
            get
            {
                if (_fullPath != null && string.Equals(Path.GetFileNameWithoutExtension(_fullPath), FileName, StringComparison.OrdinalIgnoreCase)) return _fullPath;
                return Path.Combine(Project?.GetFullPath(Category) ?? "", Project.WithDwg(FileName));
            }
            set => _fullPath = value;
        }
        /// <summary>The category below its top category folder ("" for a file directly in it).</summary>
        public string RelativeCategory
        {
            get { var i = Category.IndexOf('\\'); return i < 0 ? "" : Category.Substring(i + 1); }
        }
        public bool IsCategory => false;
        /// <summary>The drawing's companion XML file.</summary>
        public string FileFullPath => Path.ChangeExtension(DrawingFullPath, ".xml");
        /// <summary>Path of the drawing relative to a folder, with backslashes.</summary>
        public string GetRelativePath(string basePath, bool includeFileName = true)
        {
            var from = new Uri(Path.GetFullPath(basePath).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar);
            var rel = Uri.UnescapeDataString(from.MakeRelativeUri(new Uri(DrawingFullPath)).ToString()).Replace('/', '\\');
            return rel;
        }
        public string DrawingLogicalPath => string.IsNullOrEmpty(Category) ? Name : Category + "\\" + Name;
        public string CategoryFullPath => Project == null ? Path.GetDirectoryName(DrawingFullPath) : Project.GetFullPath(Category);
        public bool IsOpened => Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.Cast<Autodesk.AutoCAD.ApplicationServices.Document>()
            .Any(d => string.Equals(d.Name, DrawingFullPath, StringComparison.OrdinalIgnoreCase));
        public override string ToString() => DrawingLogicalPath;
    }

    public enum ViewType { General = 0, Detail = 1, Section = 2, Elevation = 3, Longitudinal = 4, Cross = 5 }

    /// <summary>A drawing of the Views category.</summary>
    public class ProjectView : ProjectFile
    {
        public ProjectView(Project project) : base(project) { }
        internal ProjectView(Project project, string fullPath) : base(project, fullPath) { }
        public ViewType ViewType { get; set; } = ViewType.General;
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
        private ProjectConfiguration _config;
        public ProjectConfiguration Configuration => _config ?? (_config = new ProjectConfiguration(this));
        public string ConstructCategory => GetCategoryString(FileCategory.Construct);
        public string SystemCategory => GetCategoryString(FileCategory.Systems);
        public string ElementCategory => GetCategoryString(FileCategory.Element);
        public string ViewCategory => GetCategoryString(FileCategory.View);
        public string SheetCategory => GetCategoryString(FileCategory.Sheet);

        public string GetCategoryString(FileCategory category) => Folders.FirstOrDefault(f => f.cat == category).folder ?? "";
        internal FileCategory CategoryOf(string category)
        {
            var top = (category ?? "").TrimStart('.', '\\', '/').Split('\\', '/')[0];
            switch (top.ToLowerInvariant())
            {
                case "constructs": return FileCategory.Systems;
                case "elements": return FileCategory.Elements;
                case "views": return FileCategory.Views;
                case "sheets": return FileCategory.Sheets;
                default: return FileCategory.None;
            }
        }
        private string Relative(string path)
        {
            if (!Path.IsPathRooted(path)) return path.Replace('/', '\\').TrimStart('.', '\\');
            var full = Path.GetFullPath(path).TrimEnd(Path.DirectorySeparatorChar);
            var root = Root.TrimEnd(Path.DirectorySeparatorChar);
            if (!full.StartsWith(root, StringComparison.OrdinalIgnoreCase)) return "";
            return full.Substring(root.Length).TrimStart(Path.DirectorySeparatorChar).Replace(Path.DirectorySeparatorChar, '\\');
        }
        /// <summary>Folder of a path relative to the project folder ("Elements\\Sub").</summary>
        internal string GetCategoryRelativeToProject(string path) => Relative(path);

        /// <summary>Full path of a category (a path relative to the project folder).</summary>
        public string GetFullPath(string category) =>
            string.IsNullOrEmpty(category) ? Root
            : Path.IsPathRooted(category) ? Path.GetFullPath(category)
            : Path.GetFullPath(Path.Combine(Root, category.Replace('\\', Path.DirectorySeparatorChar).TrimStart(Path.DirectorySeparatorChar)));

        /// <summary>A path (full, or relative to the project) relative to its top category folder: "...\\Elements\\A\\B" gives "A\\B".</summary>
        public string GetCategoryRelativePath(string path)
        {
            var rel = Relative(path);
            var i = rel.IndexOf('\\');
            return i < 0 ? "" : rel.Substring(i + 1);
        }
        /// <summary>The top category of a path (full, or relative to the project).</summary>
        public FileCategory GetCategory(string path) => CategoryOf(Relative(path));

        public bool CategoryExists(string category) => Directory.Exists(GetFullPath(category));
        public void AddCategory(string category) => Directory.CreateDirectory(GetFullPath(category));
        public void AddCategory(string parentCategory, string name) => AddCategory(string.IsNullOrEmpty(parentCategory) ? name : parentCategory + "\\" + name);

        public bool FileBelongToProject(string fileName)
        {
            var full = Path.GetFullPath(fileName);
            return full.StartsWith(Root + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) && GetCategory(full) != FileCategory.None;
        }
        public bool FileBelongToProject(Database db) => db != null && !string.IsNullOrEmpty(db.Filename) && FileBelongToProject(db.Filename);

        /// <summary>A drawing of the project, by full path or by path relative to the project folder; Nothing if there is none.</summary>
        public ProjectFile GetFile(string fileName)
        {
            if (string.IsNullOrEmpty(fileName)) return null;
            var full = Path.IsPathRooted(fileName) ? fileName : ResolveDrawing(fileName);
            if (!FileBelongToProject(full) || !File.Exists(full)) return null;
            return ProjectFile.For(this, full);
        }
        internal static string WithDwg(string path) => path.EndsWith(".dwg", StringComparison.OrdinalIgnoreCase) ? path : path + ".dwg";
        private string ResolveDrawing(string relative) => WithDwg(GetFullPath(relative));
        public ProjectFile GetFile(Database db) => db == null ? null : GetFile(db.Filename);

        private IEnumerable<string> Drawings(string dir, bool sub) =>
            Directory.Exists(dir) ? Directory.GetFiles(dir, "*.dwg", sub ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly).OrderBy(f => f, StringComparer.OrdinalIgnoreCase) : Enumerable.Empty<string>();

        public ProjectFile[] GetFiles(FileCategory category) => GetFiles(GetCategoryString(category), true);
        public ProjectFile[] GetFiles(string category, bool includeSubCategories) =>
            Drawings(GetFullPath(category), includeSubCategories).Select(f => ProjectFile.For(this, f)).ToArray();
        public ProjectFile[] GetAllFiles(bool includeXrefs = true) =>
            new[] { "Constructs", "Elements", "Views", "Sheets" }.SelectMany(c => GetFiles(c, true)).ToArray();
        public ProjectFile[] GetSheets(bool includeSubCategories) => GetFiles(GetCategoryString(FileCategory.Sheet), includeSubCategories);

        public ProjectFile AddFile(string sourceFile, string category)
        {
            var dir = GetFullPath(category);
            Directory.CreateDirectory(dir);
            var target = Path.Combine(dir, Path.GetFileName(sourceFile));
            if (!string.Equals(Path.GetFullPath(sourceFile), target, StringComparison.OrdinalIgnoreCase)) File.Copy(sourceFile, target, true);
            return ProjectFile.For(this, target);
        }
        /// <summary>Copies a drawing (paths relative to the project folder); false when the source is missing.</summary>
        public bool CopyFile(string sourceFile, string destinationFile, string newName, bool overwrite)
        {
            var src = ResolveDrawing(sourceFile);
            var dst = ResolveDrawing(destinationFile);
            if (!File.Exists(src) || (File.Exists(dst) && !overwrite)) return false;
            Directory.CreateDirectory(Path.GetDirectoryName(dst));
            File.Copy(src, dst, true);
            var xml = Path.ChangeExtension(src, ".xml");
            if (File.Exists(xml)) File.Copy(xml, Path.ChangeExtension(dst, ".xml"), true);
            return true;
        }
        public ProjectFile CopyFile(ProjectFile source, string category, string newName)
        {
            var dir = GetFullPath(category);
            Directory.CreateDirectory(dir);
            var target = Path.Combine(dir, WithDwg(string.IsNullOrEmpty(newName) ? source.FileName : newName));
            File.Copy(source.DrawingFullPath, target, true);
            return ProjectFile.For(this, target);
        }
        public bool RemoveFile(ProjectFile file) => Delete(file.DrawingFullPath);
        private static bool Delete(string dwg)
        {
            if (!File.Exists(dwg)) return false;
            File.Delete(dwg);
            var xml = Path.ChangeExtension(dwg, ".xml");
            if (File.Exists(xml)) File.Delete(xml);
            return true;
        }
        public bool RemoveSheet(string category, string name) => Delete(Path.Combine(GetFullPath(category), name + ".dwg"));
        public bool RemoveConstruct(string category, string name) => Delete(Path.Combine(GetFullPath(category), name + ".dwg"));
        /// <summary>Renames a drawing and its XML file (old and new paths relative to the project, without extension).</summary>
        public bool RenameFile(string oldRelativePath, string newRelativePath, string newName)
        {
            var src = GetFullPath(oldRelativePath); var dst = GetFullPath(newRelativePath);
            bool moved = false;
            foreach (var ext in new[] { ".dwg", ".xml" })
                if (File.Exists(src + ext) && !File.Exists(dst + ext)) { File.Move(src + ext, dst + ext); moved = true; }
            return moved;
        }
        public bool RenameSubcategory(string oldCategory, string newCategory)
        {
            var src = GetFullPath(oldCategory); var dst = GetFullPath(newCategory);
            if (!Directory.Exists(src) || Directory.Exists(dst)) return false;
            Directory.Move(src, dst);
            return true;
        }
        /// <summary>
        /// Refresh, Save, Close and Dispose do nothing here, so Number, Description, levels and
        /// divisions live only in memory for this Project object and are never written to the .apj
        /// file, which a real project saves.
        /// </summary>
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
        /// <summary>
        /// The save argument is ignored; the project is only dropped from the open set, and stays
        /// current if it was, whereas a real close with save set writes the project first.
        /// </summary>
        public void CloseProject(Project project, bool save)
        {
            if (project == null) return;
            _open.Remove(project.FileName);
        }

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

