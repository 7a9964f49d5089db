/*
 * Holds the settings for one solve run and saves them to, or loads them from, an indented XML file
 * through DataContractSerializer. The rich public objects (option set, project file, file handles,
 * view models, option selections) are marked IgnoreDataMember. Each of their setters copies a
 * plain key (code, GUID, full path, code list or name pairs) into a private DataMember property,
 * so only those keys reach the XML. After reading, RetrieveProperties rebuilds the rich objects
 * from the keys, looking the option set and project file up in the lspecfile through GarbeRenXml.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using System.Xml;
using GarbeRen.Common;
using GarbeRen.Common.Models;

namespace GarbeRen.Revit.Models;

[DataContract]
public class SolveRevitItem
{
    /// <summary>
    /// Backing stores for the serialized keys; hidden in the debugger so only the properties show.
    /// </summary>
    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    private string _OptSetCode;

    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    private string _ProjectFileGuid;

    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    private List<TempExportView> _TempExportViews;

    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    private string _SolveNonRevitFileFilePath;

    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    private string _SolveRevitFileFilePath;

    [DebuggerBrowsable(DebuggerBrowsableState.Never)]
    private List<string> _OptSelCodes;

    /// <summary>
    /// The private DataMember properties are the serialized form; outside deserialization they
    /// change only through the matching public setters below.
    /// </summary>
    [DataMember]
    private string OptSetCode
    {
        get { return _OptSetCode; }
        set { _OptSetCode = value; }
    }

    [DataMember]
    private string ProjectFileGuid
    {
        get { return _ProjectFileGuid; }
        set { _ProjectFileGuid = value; }
    }

    [DataMember]
    private List<TempExportView> TempExportViews
    {
        get { return _TempExportViews; }
        set { _TempExportViews = value; }
    }

    [DataMember]
    private string SolveNonRevitFileFilePath
    {
        get { return _SolveNonRevitFileFilePath; }
        set { _SolveNonRevitFileFilePath = value; }
    }

    [DataMember]
    private string SolveRevitFileFilePath
    {
        get { return _SolveRevitFileFilePath; }
        set { _SolveRevitFileFilePath = value; }
    }

    [DataMember]
    private List<string> OptSelCodes
    {
        get { return _OptSelCodes; }
        set { _OptSelCodes = value; }
    }

    /// <summary>
    /// Runtime objects that are never serialized; after a load they exist only if
    /// RetrieveProperties could rebuild them from the keys.
    /// </summary>
    private OptSet _optSet;

    private RevitProjectFile _projectFile;

    private List<ViewModel> _exportViews;

    private FileInfo _solveNonRevitFile;

    private FileInfo _solveRevitFile;

    private List<OptSel> _optSels;

    private DirectoryInfo _projectDir;

    private string _lspecfile;

    [IgnoreDataMember]
    public OptSet OptSet
    {
        get { return _optSet; }
        set
        {
            _optSet = value;
            // The value must be non-null, since its Code is read at once to refresh the serialized
            // key.
            OptSetCode = _optSet.Code;
        }
    }

    [IgnoreDataMember]
    public RevitProjectFile ProjectFile
    {
        get { return _projectFile; }
        set
        {
            _projectFile = value;
            ProjectFileGuid = _projectFile.GUID;
        }
    }

    [IgnoreDataMember]
    public List<ViewModel> ExportViews
    {
        get { return _exportViews; }
        set
        {
            _exportViews = value;
            // Each view is reduced to its OptSetCode and SourceViewName pair, so three views give
            // three TempExportView entries and nothing else of the ViewModel is kept.
            TempExportViews = _exportViews.Select(vm => new TempExportView
            {
                OptSetcode = vm.OptSetCode,
                SourceViewName = vm.SourceViewName
            })
                .ToList();
        }
    }

    [IgnoreDataMember]
    public FileInfo SolveNonRevitFile
    {
        get { return _solveNonRevitFile; }
        set
        {
            _solveNonRevitFile = value;
            SolveNonRevitFileFilePath = _solveNonRevitFile.FullName;
        }
    }

    [IgnoreDataMember]
    public FileInfo SolveRevitFile
    {
        get { return _solveRevitFile; }
        set
        {
            _solveRevitFile = value;
            SolveRevitFileFilePath = _solveRevitFile.FullName;
        }
    }

    [IgnoreDataMember]
    public List<OptSel> OptSels
    {
        get { return _optSels; }
        set
        {
            _optSels = value;
            // Only the codes survive a save and load; any other OptSel data is rebuilt with
            // defaults in RetrieveOptSelCodesProperty.
            OptSelCodes = _optSels.Select(os => os.Code).ToList();
        }
    }

    [IgnoreDataMember]
    public DirectoryInfo ProjectDir
    {
        get { return _projectDir; }
        // Set only from the lspecfile setter, so it always follows the spec file's folder.
        private set { _projectDir = value; }
    }

    [DataMember]
    public string lspecfile
    {
        get { return _lspecfile; }
        set
        {
            _lspecfile = value;
            // The serializer also calls this setter when it reads lspecfile, which is how
            // ProjectDir comes back after a load. For example, "jobs\a\spec.xml" gives the
            // "jobs\a" directory.
            ProjectDir = new FileInfo(lspecfile).Directory;
        }
    }

    [DataMember]
    public SolveRequest Request { get; set; }

    [DataMember]
    public bool SkipSolvingCloudModelPartial { get; set; }

    [DataMember]
    public bool Mirror { get; set; }

    [DataMember]
    public bool CollectDetails { get; set; }

    [DataMember]
    public bool ExportFBX { get; set; }

    [DataMember]
    public bool ExportIFC { get; set; }

    [DataMember]
    public bool PublishDWF { get; set; }

    [DataMember]
    public bool PublishDWFx { get; set; }

    [DataMember]
    public bool PublishPDF { get; set; }

    [DataMember]
    public string OutputLocation { get; set; }

    [DataMember]
    public string OutputName { get; set; }

    static void RetrieveOptSetProperty(SolveRevitItem item)
    {
        Logger.LogDebug($"{nameof(SolveRevitItem)}.{nameof(RetrieveOptSetProperty)}");
        if (string.IsNullOrEmpty(item.OptSetCode)) return;
        // Needs lspecfile to be restored already. If the lookup returns null, OptSet stays null
        // while OptSetCode keeps the stored code.
        OptSet optSet = GarbeRenXml.GetOptSet(item.lspecfile, new OptSet(item.OptSetCode, string.Empty), true);
        if (optSet != null) item.OptSet = optSet;
    }

    static void RetrieveProjectFileProperty(SolveRevitItem item)
    {
        Logger.LogDebug($"{nameof(SolveRevitItem)}.{nameof(RetrieveProjectFileProperty)}");
        if (string.IsNullOrEmpty(item.ProjectFileGuid)) return;
        List<RevitProjectFile> rpfs = GarbeRenXml.GetRevitProjectFiles(item.lspecfile);
        // GUIDs are matched case-insensitively, so "ABC" finds "abc".
        RevitProjectFile rpf = rpfs.FirstOrDefault(x =>
            string.Compare(item.ProjectFileGuid, x.GUID, StringComparison.OrdinalIgnoreCase) == 0);
        if (rpf != null) item.ProjectFile = rpf;
    }

    static void RetrieveSolveNonRevitFileProperty(SolveRevitItem item)
    {
        Logger.LogDebug($"{nameof(SolveRevitItem)}.{nameof(RetrieveSolveNonRevitFileProperty)}");
        if (string.IsNullOrEmpty(item.SolveNonRevitFileFilePath)) return;
        // A FileInfo is built from the stored path whether or not the file still exists.
        item.SolveNonRevitFile = new FileInfo(item.SolveNonRevitFileFilePath);
    }

    static void RetrieveSolveRevitFileProperty(SolveRevitItem item)
    {
        Logger.LogDebug($"{nameof(SolveRevitItem)}.{nameof(RetrieveSolveRevitFileProperty)}");
        if (string.IsNullOrEmpty(item.SolveRevitFileFilePath)) return;
        item.SolveRevitFile = new FileInfo(item.SolveRevitFileFilePath);
    }

    static void RetrieveOptSelCodesProperty(SolveRevitItem item)
    {
        Logger.LogDebug($"{nameof(SolveRevitItem)}.{nameof(RetrieveOptSelCodesProperty)}");
        if (item.OptSelCodes is null || !item.OptSelCodes.Any()) return;
        // Only the code is stored, so each OptSel comes back with an empty name and a false flag.
        item.OptSels = item.OptSelCodes.Select(os =>
                new OptSel(os, string.Empty, false))
            .ToList();
    }

    static void RetrieveExportViewsProperty(SolveRevitItem item)
    {
        Logger.LogDebug($"{nameof(SolveRevitItem)}.{nameof(RetrieveExportViewsProperty)}");
        List<TempExportView> tempExportViews = item.TempExportViews;
        // The empty list is assigned first because DataContractSerializer does not run
        // constructors. This way ExportViews is never null after a load, even with no stored
        // views.
        item.ExportViews = new List<ViewModel>();
        if (tempExportViews is null || !tempExportViews.Any()) return;
        item.ExportViews = tempExportViews
            .Select(tev => new ViewModel
            {
                OptSetCode = tev.OptSetcode,
                SourceViewName = tev.SourceViewName
            })
            .ToList();
    }

    static void RetrieveProperties(SolveRevitItem item)
    {
        Logger.LogDebug($"{nameof(SolveRevitItem)}.{nameof(RetrieveProperties)}");
        // Runs each rebuild step once on a freshly read item; every step skips itself when its key
        // is missing.
        RetrieveOptSetProperty(item);
        RetrieveProjectFileProperty(item);
        RetrieveSolveNonRevitFileProperty(item);
        RetrieveSolveRevitFileProperty(item);
        RetrieveOptSelCodesProperty(item);
        RetrieveExportViewsProperty(item);
    }

    public void SerializeObjectToFile()
    {
        Logger.LogDebug($"{nameof(SolveRevitItem)}.{nameof(SerializeObjectToFile)}");
        try
        {
            // The file goes next to SolveNonRevitFile and takes its base name, so "dir\model.ifc"
            // becomes "dir\model-lsVUploadData.xml". If SolveNonRevitFile is null, the exception
            // lands in the catch below and no file is written.
            string filePath =
                SolveNonRevitFile.DirectoryName
                + "\\"
                + Path.GetFileNameWithoutExtension(SolveNonRevitFile.Name)
                + "-lsVUploadData.xml";
            // GetType() makes the serializer use the runtime type of the instance.
            DataContractSerializer serializer = new DataContractSerializer(GetType());
            XmlWriterSettings xmlWriterSettings = new XmlWriterSettings { Indent = true };
            using var xmlWriter = XmlWriter.Create(filePath, xmlWriterSettings);
            serializer.WriteObject(xmlWriter, this);
        }
        catch (Exception ex)
        {
            // Failures are only logged as warnings, so the caller gets no signal that nothing was
            // saved.
            Logger.LogWarning(ex);
        }

    }

    public static SolveRevitItem DeserializeFileToObject(string filePath)
    {
        Logger.LogDebug($"{nameof(SolveRevitItem)}.{nameof(DeserializeFileToObject)}");
        // A missing file is reported on the console and gives null rather than an exception.
        if (!File.Exists(filePath))
        {
            Console.WriteLine($"File does not exist: {filePath}");
            return null;
        }

        SolveRevitItem rtnModel = null;

        try
        {
            DataContractSerializer serializer = new DataContractSerializer(typeof(SolveRevitItem));
            using var xmlReader = XmlReader.Create(filePath);
            // Returns null when the root element is not a SolveRevitItem contract.
            if (!serializer.IsStartObject(xmlReader)) return null;
            rtnModel = (SolveRevitItem)serializer.ReadObject(xmlReader);
            RetrieveProperties(rtnModel);
        }
        catch (Exception ex)
        {
            Logger.LogWarning(ex);
            // Any read or rebuild error is logged and turned into null, so callers only need a
            // null check.
            return null;
        }

        return rtnModel;
    }

    public SolveRevitItem(
        SolveRequest request,
        string lspecfile,
        FileInfo SolveNonRevitFile,
        FileInfo SolveRevitFile,
        bool Mirror,
        bool ExportFBX,
        bool ExportIFC)
    {
        Request = SolveRequest.None;
        Request = request;
        this.lspecfile = lspecfile;
        this.SolveNonRevitFile = SolveNonRevitFile;
        this.SolveRevitFile = SolveRevitFile;
        this.Mirror = Mirror;
        this.ExportFBX = ExportFBX;
        this.ExportIFC = ExportIFC;
        // Goes through the setter so TempExportViews also starts as an empty list, which is saved
        // as an empty list rather than as null.
        ExportViews = new List<ViewModel>();
    }

    public SolveRevitItem(FileInfo SolveRevitFile)
    {
        Request = SolveRequest.None;
        // The single-file form always marks the partial cloud-model solve as skipped and leaves
        // SolveNonRevitFile unset.
        SkipSolvingCloudModelPartial = true;
        this.SolveRevitFile = SolveRevitFile;
        ExportViews = new List<ViewModel>();
    }

    /// <summary>
    /// The serialized shape of one export view, written in place of the ViewModel.
    /// </summary>
    [DataContract]
    private struct TempExportView
    {
        [DataMember]
        public string SourceViewName;

        [DataMember]
        public string OptSetcode;
    }
}
