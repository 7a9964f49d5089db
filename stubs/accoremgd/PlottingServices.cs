// Stand-in for accoremgd.dll, namespaces Autodesk.AutoCAD.PlottingServices and Autodesk.AutoCAD.Internal
// (AutoCAD managed API): publish lists (DSD data), the publisher (records what it is asked to publish),
// the plot progress dialog, and the internal selection helper.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.PlottingServices
{
    /// <summary>
    /// Imitates AutoCAD's plotting and publishing classes: DsdData round-trips its publish list
    /// through its own key=value file, Publisher reads that list back and records it instead of
    /// plotting, and the progress dialog, plot config and internal helpers mostly hold values or do
    /// nothing.
    /// </summary>
    public enum SheetType { SingleDwf = 0, MultiDwf = 1, OriginalDevice = 2, SingleDwfx = 3, MultiDwfx = 4, SinglePdf = 5, MultiPdf = 6, Count = 7 }

    public class DsdEntry
    {
        public string DwgName { get; set; } = "";
        public string Layout { get; set; } = "";
        public string Title { get; set; } = "";
        public string NpsSourceDwg { get; set; } = "";
        public string Nps { get; set; } = "";
        public bool Has3dDwfSetup { get; set; }
    }

    public class DsdEntryCollection : IEnumerable<DsdEntry>, IDisposable
    {
        private readonly List<DsdEntry> _entries = new List<DsdEntry>();
        public int Add(DsdEntry entry) { _entries.Add(entry); return _entries.Count - 1; }
        public int Count => _entries.Count;
        public DsdEntry this[int index] => _entries[index];
        public void RemoveAt(int index) => _entries.RemoveAt(index);
        public void Clear() => _entries.Clear();
        public IEnumerator<DsdEntry> GetEnumerator() => _entries.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
        public void Dispose() { }
    }

    /// <summary>A publish list; WriteDsd/ReadDsd keep it in a plain key=value file of this stand-in's own.</summary>
    public class DsdData : IDisposable
    {
        private DsdEntryCollection _entries = new DsdEntryCollection();
        private readonly Dictionary<string, string> _unrecognized = new Dictionary<string, string>();
        public string ProjectPath { get; set; } = "";
        public SheetType SheetType { get; set; } = SheetType.MultiDwf;
        public string DestinationName { get; set; } = "";
        public string SheetSetName { get; set; } = "";
        public int NoOfCopies { get; set; } = 1;
        public bool IsHomogeneous { get; set; }
        public bool PlotStampOn { get; set; }
        public bool PromptForDwfName { get; set; }
        public bool IsSheetSet { get; set; }
        public string LogFilePath { get; set; } = "";
        public string Password { get; set; } = "";
        public int MajorVersion => 2;
        public int MinorVersion => 2;
        public void SetDsdEntryCollection(DsdEntryCollection contents) { _entries = contents ?? new DsdEntryCollection(); }
        public DsdEntryCollection GetDsdEntryCollection() => _entries;
        public void SetUnrecognizedData(string sectionName, string sectionData) => _unrecognized[sectionName] = sectionData;
        public string GetUnrecognizedData(string sectionName) => _unrecognized.TryGetValue(sectionName, out var v) ? v : "";

        public void WriteDsd(string dsdFilePath)
        {
            using (var w = new StreamWriter(dsdFilePath))
            {
                w.WriteLine("[Target]");
                w.WriteLine("Type=" + (int)SheetType);
                w.WriteLine("DWF=" + DestinationName);
                w.WriteLine("OUT=" + ProjectPath);
                w.WriteLine("Copies=" + NoOfCopies);
                w.WriteLine("SheetSet=" + SheetSetName);
                foreach (var e in _entries)
                {
                    w.WriteLine("[DWF6Sheet:" + e.Title + "]");
                    w.WriteLine("DWG=" + e.DwgName);
                    w.WriteLine("Layout=" + e.Layout);
                    w.WriteLine("Setup=" + e.Nps);
                    w.WriteLine("OriginalSheetPath=" + e.NpsSourceDwg);
                }
            }
        }

        public void ReadDsd(string dsdFilePath)
        {
            if (!File.Exists(dsdFilePath)) throw new Runtime.Exception(ErrorStatus.FileNotFound);
            var entries = new DsdEntryCollection();
            DsdEntry cur = null;
            foreach (var raw in File.ReadAllLines(dsdFilePath))
            {
                var line = raw.Trim();
                if (line.StartsWith("[DWF6Sheet:", StringComparison.OrdinalIgnoreCase)) { cur = new DsdEntry { Title = line.Substring(11).TrimEnd(']') }; entries.Add(cur); continue; }
                if (line.StartsWith("[")) { cur = null; continue; }
                var eq = line.IndexOf('=');
                if (eq < 0) continue;
                string k = line.Substring(0, eq), v = line.Substring(eq + 1);
                if (cur != null)
                {
                    if (k == "DWG") cur.DwgName = v; else if (k == "Layout") cur.Layout = v; else if (k == "Setup") cur.Nps = v; else if (k == "OriginalSheetPath") cur.NpsSourceDwg = v;
                }
                else if (k == "Type" && int.TryParse(v, out var t)) SheetType = (SheetType)t;
                else if (k == "DWF") DestinationName = v;
                else if (k == "OUT") ProjectPath = v;
                else if (k == "Copies" && int.TryParse(v, out var c)) NoOfCopies = c;
                else if (k == "SheetSet") SheetSetName = v;
            }
            _entries = entries;
        }
        public void Dispose() { }
    }

    public enum PlotMessageIndex { DialogTitle = 0, CancelJobButtonMessage = 1, CancelSheetButtonMessage = 2, SheetSetProgressCaption = 3, SheetProgressCaption = 4, Status = 5 }
    public enum PlotProgressDialogStatus { Ready = 0, Canceled = 1 }

    public class PlotProgressDialog : IDisposable
    {
        private readonly Dictionary<PlotMessageIndex, string> _messages = new Dictionary<PlotMessageIndex, string>();
        /// <summary>
        /// The showCancelSheetButton argument is ignored here, and the cancel flags below stay
        /// false, unlike AutoCAD, where they report a user's cancel.
        /// </summary>
        public PlotProgressDialog(bool isPreview, int sheetCount, bool showCancelSheetButton) { IsPreview = isPreview; SheetCount = sheetCount; }
        public bool IsPreview { get; }
        public int SheetCount { get; }
        public bool IsVisible { get; set; }
        public bool IsPlotCancelled => false;
        public bool IsSheetCancelled => false;
        public int LowerPlotProgressRange { get; set; }
        public int UpperPlotProgressRange { get; set; } = 100;
        public int PlotProgressPos { get; set; }
        public int LowerSheetProgressRange { get; set; }
        public int UpperSheetProgressRange { get; set; } = 100;
        public int SheetProgressPos { get; set; }
        public PlotProgressDialogStatus StatusMsgString { get; set; }
        public void set_PlotMsgString(PlotMessageIndex index, string value) => _messages[index] = value;
        public string get_PlotMsgString(PlotMessageIndex index) => _messages.TryGetValue(index, out var v) ? v : "";
        public void OnBeginPlot() { IsVisible = true; }
        public void OnEndPlot() { IsVisible = false; }
        public void OnBeginSheet() { }
        public void OnEndSheet() { }
        public void Destroy() { }
        public void Dispose() { }
    }

    public class PlotConfig
    {
        public string DeviceName { get; set; } = "";
        /// <summary>
        /// This is always true in this stub, whereas AutoCAD reports whether the device is set to
        /// plot to file.
        /// </summary>
        public bool IsPlotToFile => true;
    }

    public static class PlotConfigManager
    {
        /// <summary>
        /// Unlike AutoCAD, this leaves CurrentConfig unchanged, so CurrentConfig keeps its empty
        /// device name.
        /// </summary>
        public static PlotConfig SetCurrentConfig(string deviceName) => new PlotConfig { DeviceName = deviceName };
        public static PlotConfig CurrentConfig { get; } = new PlotConfig();
    }

    public enum ProcessPlotState { NotPlotting = 0, ForegroundPlotting = 1, BackgroundPlotting = 2 }
    public static class PlotFactory
    {
        /// <summary>
        /// This is always NotPlotting here, while AutoCAD reports when a plot is in progress.
        /// </summary>
        public static ProcessPlotState ProcessPlotState => ProcessPlotState.NotPlotting;
    }

    /// <summary>Publishes nothing: keeps each publish list it is handed so a caller can see what would be published.</summary>
    public class Publisher
    {
        public List<DsdData> Published { get; } = new List<DsdData>();
        public List<string> PublishedDsdFiles { get; } = new List<string>();
        public event EventHandler AboutToBeginPublishing;
        public event EventHandler EndPublish;
        public void PublishDsd(string dsdFile, PlotProgressDialog progressDialog)
        {
            AboutToBeginPublishing?.Invoke(this, EventArgs.Empty);
            var d = new DsdData();
            d.ReadDsd(dsdFile);
            Published.Add(d);
            PublishedDsdFiles.Add(dsdFile);
            EndPublish?.Invoke(this, EventArgs.Empty);
        }
        public void PublishExecute(DsdData dsdData, PlotConfig plotConfig)
        {
            AboutToBeginPublishing?.Invoke(this, EventArgs.Empty);
            Published.Add(dsdData);
            EndPublish?.Invoke(this, EventArgs.Empty);
        }
        public void PublishDsd(string dsdFile, PlotProgressDialog progressDialog, bool showPublishedFileInViewer) => PublishDsd(dsdFile, progressDialog);
    }
}

namespace Autodesk.AutoCAD.Internal
{
    using Autodesk.AutoCAD.ApplicationServices.Core;

    public static class Utils
    {
        /// <summary>Makes the ids the active editor's pick-first selection.</summary>
        public static void SelectObjects(ObjectId[] selection)
        {
            Application.DocumentManager.MdiActiveDocument?.Editor.SetImpliedSelection(selection);
        }
        /// <summary>
        /// This has an empty body here, while AutoCAD redisplays the command prompt.
        /// </summary>
        public static void PostCommandPrompt() { }
        public static bool IsCommandActive(string name) => false;
        public static void SetFocusToDwgView() { }
    }
}
