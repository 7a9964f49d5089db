// Stand-in for acmgd.dll, namespace Autodesk.AutoCAD.Windows (AutoCAD managed API): palette sets holding
// WinForms controls or WPF visuals, and the AutoCAD colour dialog. Nothing is shown; state is kept.
using System;
using System.Collections.Generic;
using System.Drawing;
using Color = Autodesk.AutoCAD.Colors.Color;
using ColorMethod = Autodesk.AutoCAD.Colors.ColorMethod;

namespace Autodesk.AutoCAD.Windows
{
    [Flags] public enum DockSides { None = 0, Left = 0x1000, Right = 0x2000, Top = 0x4000, Bottom = 0x8000 }
    [Flags]
    public enum PaletteSetStyles
    {
        ShowPropertiesMenu = 0x2, ShowAutoHideButton = 0x4, ShowCloseButton = 0x8, NameEditable = 0x10, ShowTabForSingle = 0x40,
        UseSinglePaletteTabNameForCaption = 0x80, Snappable = 0x20, NoTitleBar = 0x8000, PauseAutoRollupForChildModalDialog = 0x10000
    }
    public enum StateEventIndex { Hide = 0, Show = 1, ThemeChange = 4 }

    public class PaletteSetStateEventArgs : EventArgs
    {
        public PaletteSetStateEventArgs(StateEventIndex newState) { NewState = newState; }
        public StateEventIndex NewState { get; }
    }
    public delegate void PaletteSetStateEventHandler(object sender, PaletteSetStateEventArgs e);

    public class PalettePersistEventArgs : EventArgs
    {
        public object ConfigurationSection => null;
    }
    public delegate void PalettePersistEventHandler(object sender, PalettePersistEventArgs e);

    public class Palette
    {
        internal Palette(string name, object content) { Name = name; Content = content; }
        public string Name { get; set; }
        public object Content { get; }
        public PaletteSet PaletteSet { get; internal set; }
    }

    public class PaletteSet : Window
    {
        private readonly List<Palette> _palettes = new List<Palette>();
        private bool _visible;
        public PaletteSet(string name) { Name = name; Text = name; }
        public PaletteSet(string name, Guid toolId) : this(name) { Id = toolId; }
        public PaletteSet(string name, string cmd, Guid toolId) : this(name, toolId) { }
        public string Name { get; set; }
        public Guid Id { get; }
        public PaletteSetStyles Style { get; set; }
        public DockSides Dock { get; set; }
        public DockSides DockEnabled { get; set; } = DockSides.Left | DockSides.Right;
        public bool KeepFocus { get; set; }
        public bool AutoRollUp { get; set; }
        public bool RolledUp { get; set; }
        public bool Anchored => Dock != DockSides.None;
        public Size MinimumSize { get; set; }
        public Size MaximumSize { get; set; }
        public int Opacity { get; set; } = 100;
        public bool EnableTransparency(bool value) => true;
        public int Count => _palettes.Count;
        public Palette this[int index] => _palettes[index];
        public override bool Visible
        {
            get => _visible;
            set { if (_visible == value) return; _visible = value; StateChanged?.Invoke(this, new PaletteSetStateEventArgs(value ? StateEventIndex.Show : StateEventIndex.Hide)); }
        }
        public event PaletteSetStateEventHandler StateChanged;
        public event PalettePersistEventHandler Load;
        public event PalettePersistEventHandler Save;
        public event EventHandler PaletteActivated;
        public event EventHandler SizeChanged;
        public Palette Add(string name, System.Windows.Forms.Control control) => AddPalette(name, control);
        public Palette Add(string name, Uri htmlPage) => AddPalette(name, htmlPage);
        public Palette AddVisual(string name, System.Windows.UIElement element) => AddPalette(name, element);
        /// <summary>
        /// This stub ignores the resize flag and only stores the element, whereas AutoCAD uses the
        /// flag to size the WPF content to the palette.
        /// </summary>
        public Palette AddVisual(string name, System.Windows.UIElement element, bool bResizeContentToPaletteSize) => AddPalette(name, element);
        private Palette AddPalette(string name, object content)
        {
            var p = new Palette(name, content) { PaletteSet = this };
            _palettes.Add(p);
            return p;
        }
        public void Remove(int index) => _palettes.RemoveAt(index);
        public void Activate(int index) { if (index < 0 || index >= _palettes.Count) throw new ArgumentOutOfRangeException(nameof(index)); ActiveIndex = index; PaletteActivated?.Invoke(this, EventArgs.Empty); }
        public int ActiveIndex { get; private set; }
        public void CopyTo(Palette[] array, int index) => _palettes.CopyTo(array, index);
        /// <summary>
        /// Empty body in this stub, whereas AutoCAD lays out the dock sites again.
        /// </summary>
        public void RecalculateDockSiteLayout() { }
        public void SetSize(Size size) => Size = size;
        public void SetLocation(Point location) => Location = location;
        /// <summary>
        /// The rectangle is ignored in this stub, whereas AutoCAD takes it as the palette set's
        /// floating position.
        /// </summary>
        public void InitializeFloatingPosition(System.Windows.Rect rect) { }
    }

    /// <summary>The AutoCAD colour dialog; shows nothing and answers Cancel unless a caller set <see cref="NextResult"/>.</summary>
    public class ColorDialog : IDisposable
    {
        [Flags] public enum ColorTabs { ACITab = 1, TrueColorTab = 2, ColorBookTab = 4 }
        public Color Color { get; set; } = Color.FromColorIndex(ColorMethod.ByAci, 7);
        public bool IncludeByBlockByLayer { get; set; }
        public ColorTabs Tabs { get; private set; } = ColorTabs.ACITab | ColorTabs.TrueColorTab | ColorTabs.ColorBookTab;
        public void SetDialogTabs(ColorTabs value) { Tabs = value; }
        /// <summary>Stand-in only: the result the next ShowDialog gives.</summary>
        public static System.Windows.Forms.DialogResult NextResult { get; set; } = System.Windows.Forms.DialogResult.Cancel;
        public System.Windows.Forms.DialogResult ShowDialog() => NextResult;
        public System.Windows.Forms.DialogResult ShowModal() => NextResult;
        public void Dispose() { }
    }
}

namespace Autodesk.AutoCAD.Windows
{
    /// <summary>The AutoCAD file dialog; shows nothing: it answers OK with <see cref="PreparedFilenames"/> when a caller set them, else Cancel.</summary>
    public class OpenFileDialog
    {
        [Flags]
        public enum OpenFileDialogFlags
        {
            DefaultIsFolder = 0x8, ForceDefaultFolder = 0x10, NoShellExtensions = 0x20, NoFtpSites = 0x100, NoUrls = 0x200,
            DoNotTransferRemoteFiles = 0x400, SearchPath = 0x800, AllowMultiple = 0x1000, AllowAnyExtension = 0x4000, AllowFoldersOnly = 0x10000
        }
        public OpenFileDialog(string title, string defaultName, string extension, string dialogName, OpenFileDialogFlags flags)
        { Title = title; DefaultName = defaultName; Extension = extension; DialogName = dialogName; Flags = flags; }
        public string Title { get; }
        public string DefaultName { get; }
        public string Extension { get; }
        public string DialogName { get; }
        public OpenFileDialogFlags Flags { get; }
        /// <summary>Stand-in only: the files the next dialog returns.</summary>
        public static string[] PreparedFilenames { get; set; }
        private string[] _files = new string[0];
        public System.Windows.Forms.DialogResult ShowDialog()
        {
            if (PreparedFilenames == null || PreparedFilenames.Length == 0) return System.Windows.Forms.DialogResult.Cancel;
            _files = PreparedFilenames; PreparedFilenames = null;
            return System.Windows.Forms.DialogResult.OK;
        }
        public System.Windows.Forms.DialogResult ShowModal() => ShowDialog();
        public string[] GetFilenames() => (string[])_files.Clone();
        public string Filename => _files.Length > 0 ? _files[0] : "";
    }
}
