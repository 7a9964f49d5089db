/*
 * Holds one solve request and its inputs, and saves and loads it as indented XML with
 * DataContractSerializer. The public object-valued properties are marked IgnoreDataMember. Their
 * setters write private strings or lists, which are the members that get serialized. After
 * DeserializeFileToObject reads a file, RetrieveProperties rebuilds the objects from those saved
 * values. The option set and project file are looked up again in the lspecfile, so that path has
 * to be restored by the time the rebuild runs. File paths are turned back into FileInfo objects,
 * and export views and option selections are rebuilt from their saved fields.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using System.Xml;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using OptSelModel = GarbeRen.Common.Models.OptSel;

namespace GarbeRen.Revit.Models;

[DataContract]
public class SolveRevitItem
{
    /// <summary>
    /// Private serialized values: each is written by the setter of its matching public property and
    /// read back by the Retrieve methods after loading.
    /// </summary>
    [DataMember] string OptSetCode { get; set; }
    [DataMember] string ProjectFileGuid { get; set; }
    [DataMember] List<TempExportView> TempExportViews { get; set; }
    [DataMember] string SolveNonRevitFileFilePath { get; set; }
    [DataMember] string SolveRevitFileFilePath { get; set; }
    [DataMember] List<string> OptSelCodes { get; set; }

    /// <summary>
    /// This initializer applies only to constructed instances, because DataContractSerializer
    /// creates objects without running constructors or field initializers.
    /// </summary>
    [DataMember] public SolveRequest Request { get; set; } = SolveRequest.None;

    /// <summary>
    /// Only the FileInfo-only constructor sets this to true.
    /// </summary>
    [DataMember] public bool SkipSolvingCloudModelPartial { get; set; }

    [DataMember] public bool Mirror { get; set; }
    [DataMember] public bool CollectDetails { get; set; }
    [DataMember] public bool ExportFBX { get; set; }
    [DataMember] public bool ExportIFC { get; set; }

    [DataMember] public bool PublishDWF { get; set; }
    [DataMember] public bool PublishDWFx { get; set; }
    [DataMember] public bool PublishPDF { get; set; }
    [DataMember] public string OutputLocation { get; set; }
    [DataMember] public string OutputName { get; set; }

    [IgnoreDataMember] OptSet _optSet;

    [IgnoreDataMember]
    public OptSet OptSet
    {
        get => _optSet;
        // Copies the code into OptSetCode for serialization; the value must not be null, because
        // its Code is read here.
        set
        {
            _optSet = value;
            OptSetCode = _optSet.Code;
        }
    }

    [IgnoreDataMember] RevitProjectFile _projectFile;

    [IgnoreDataMember]
    public RevitProjectFile ProjectFile
    {
        get => _projectFile;
        // Stores the project file's GUID so the file can be found again by GUID after loading; a
        // null value throws here.
        set
        {
            _projectFile = value;
            ProjectFileGuid = _projectFile.GUID;
        }
    }

    [IgnoreDataMember] List<ViewModel> _exportViews;

    [IgnoreDataMember]
    public List<ViewModel> ExportViews
    {
        get => _exportViews;
        // Takes a snapshot of the list into TempExportViews at assignment time. Views added to the
        // list later are not in the snapshot until the property is assigned again.
        set
        {
            _exportViews = value;
            TempExportViews =
                _exportViews.Select(vm => new TempExportView { OptSetcode = vm.OptSetCode, SourceViewName = vm.SourceViewName }).ToList();
        }
    }

    [IgnoreDataMember] FileInfo _solveNonRevitFile;

    /// <summary>
    /// Surrogate property for DataMember
    /// </summary>
    [IgnoreDataMember]
    public FileInfo SolveNonRevitFile
    {
        get => _solveNonRevitFile;

        // Keeps the full path for serialization; a null FileInfo throws when FullName is read.
        set
        {
            _solveNonRevitFile = value;
            SolveNonRevitFileFilePath = _solveNonRevitFile.FullName;
        }
    }

    [IgnoreDataMember] FileInfo _solveRevitFile;

    /// <summary>
    /// Surrogate property for DataMember
    /// </summary>
    [IgnoreDataMember]
    public FileInfo SolveRevitFile
    {
        get => _solveRevitFile;

        // Keeps the full path for serialization; a null FileInfo throws when FullName is read.
        set
        {
            _solveRevitFile = value;
            SolveRevitFileFilePath = _solveRevitFile.FullName;
        }
    }

    [IgnoreDataMember] List<OptSelModel> _optSels;

    [IgnoreDataMember]
    public List<OptSelModel> OptSels
    {
        get => _optSels;
        // Keeps only each selection's Code, taken when the list is assigned; later changes to the
        // list are not saved.
        set
        {
            _optSels = value;
            OptSelCodes = _optSels.Select(os => os.Code).ToList();
        }
    }

    [IgnoreDataMember] DirectoryInfo _projectDir;

    /// <summary>
    /// ProjectDir can only be set through lspecfile, which derives it from the spec file's
    /// directory.
    /// </summary>
    [IgnoreDataMember]
    public DirectoryInfo ProjectDir
    {
        get => _projectDir;
        private set => _projectDir = value;
    }

    /// <summary>
    /// Surrogate property for DataMember
    /// </summary>
    [DataMember]
    public string lspecfile
    {
        get => _lspecfile;
        // DataContractSerializer sets this member through the setter, so a loaded item also gets
        // ProjectDir. A null or empty path makes the FileInfo constructor throw.
        set
        {
            _lspecfile = value;
            ProjectDir = new FileInfo(lspecfile).Directory;
        }
    }

    [IgnoreDataMember] string _lspecfile;

    private static void RetrieveOptSetProperty(SolveRevitItem item)
    {
        Logger.LogDebug($"{nameof(SolveRevitItem)}.{nameof(RetrieveOptSetProperty)}");
        // With no saved code, OptSet stays unset. If the lookup finds nothing, OptSet stays null
        // while OptSetCode keeps the saved code.
        if (string.IsNullOrEmpty(item.OptSetCode)) return;
        var optSet = GarbeRenXml.GetOptSet(item.lspecfile, new OptSet(item.OptSetCode), true);
        if (optSet != null) item.OptSet = optSet;
    }

    private static void RetrieveProjectFileProperty(SolveRevitItem item)
    {
        Logger.LogDebug($"{nameof(SolveRevitItem)}.{nameof(RetrieveProjectFileProperty)}");
        if (string.IsNullOrEmpty(item.ProjectFileGuid)) return;
        var projFiles = GarbeRenXml.GetRevitProjectFiles(item.lspecfile);
        // Matches GUIDs ignoring case and takes the first match; if none matches, ProjectFile
        // stays null.
        var projFile = projFiles.FirstOrDefault(x => string.Compare(item.ProjectFileGuid, x.GUID, StringComparison.OrdinalIgnoreCase) == 0);
        if (projFile != null) item.ProjectFile = projFile;
    }

    private static void RetrieveSolveNonRevitFileProperty(SolveRevitItem item)
    {
        Logger.LogDebug($"{nameof(SolveRevitItem)}.{nameof(RetrieveSolveNonRevitFileProperty)}");
        if (string.IsNullOrEmpty(item.SolveNonRevitFileFilePath)) return;
        item.SolveNonRevitFile = new FileInfo(item.SolveNonRevitFileFilePath);
    }

    private static void RetrieveSolveRevitFileProperty(SolveRevitItem item)
    {
        Logger.LogDebug($"{nameof(SolveRevitItem)}.{nameof(RetrieveSolveRevitFileProperty)}");
        if (string.IsNullOrEmpty(item.SolveRevitFileFilePath)) return;
        item.SolveRevitFile = new FileInfo(item.SolveRevitFileFilePath);
    }

    private static void RetrieveOptSelCodesProperty(SolveRevitItem item)
    {
        Logger.LogDebug($"{nameof(SolveRevitItem)}.{nameof(RetrieveOptSelCodesProperty)}");
        if (item.OptSelCodes == null || !item.OptSelCodes.Any()) return;
        // The rebuilt selections carry only their codes, with an empty second argument, so no
        // other selection data is restored.
        item.OptSels = item.OptSelCodes.Select(os => new OptSelModel(os, "")).ToList();
    }

    private static void RetrieveExportViewsProperty(SolveRevitItem item)
    {
        Logger.LogDebug($"{nameof(SolveRevitItem)}.{nameof(RetrieveExportViewsProperty)}");
        // The saved list is read before ExportViews is assigned, because that setter overwrites
        // TempExportViews.
        var savedExportViews = item.TempExportViews;
        // Assigning an empty list first means ExportViews is non-null even when no views were
        // saved.
        item.ExportViews = new List<ViewModel>();
        if (savedExportViews == null || !savedExportViews.Any()) return;
        item.ExportViews = savedExportViews
            .Select(tev => new ViewModel { OptSetCode = tev.OptSetcode, SourceViewName = tev.SourceViewName }).ToList();
    }

    /// <summary>
    /// Each step reads only its own saved value and skips when that value is empty. The two lookups
    /// also read lspecfile.
    /// </summary>
    private static void RetrieveProperties(SolveRevitItem item)
    {
        Logger.LogDebug($"{nameof(SolveRevitItem)}.{nameof(RetrieveProperties)}");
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
            // Puts the XML next to the non-Revit file; for example, C:\a\b.rvt gives
            // C:\a\b-lsVUploadData.xml. If SolveNonRevitFile is unset, the exception is caught
            // below.
            var jsonFilePath = $"{SolveNonRevitFile.DirectoryName}\\{Path.GetFileNameWithoutExtension(SolveNonRevitFile.Name)}-lsVUploadData.xml";
            DataContractSerializer serializer = new(GetType());
            XmlWriterSettings settings = new() { Indent = true };
            using XmlWriter writer = XmlWriter.Create(jsonFilePath, settings);
            // serialize current object instance directly
            serializer.WriteObject(writer, this);
        }
        catch (Exception ex)
        {
            // Failures are only logged, so the caller gets no sign that nothing was written.
            Logger.LogWarning(ex);
        }
    }

    /// <summary>
    /// Deserializes a file to an object 'SolveRevitItem'
    /// </summary>
    /// <param name="filePath">File path to be deserialized</param>
    /// <returns>The deserialized item, or null if the file does not exist or an error occurs.</returns>
    public static SolveRevitItem DeserializeFileToObject(string filePath)
    {
        Logger.LogDebug($"{nameof(SolveRevitItem)}.{nameof(DeserializeFileToObject)}");
        if (!File.Exists(filePath))
        {
            Console.WriteLine($@"File does not exist: {filePath}");
            return null;
        }

        SolveRevitItem solveRevitItem = null;
        try
        {
            DataContractSerializer serializer = new(typeof(SolveRevitItem));
            using XmlReader reader = XmlReader.Create(filePath);
            // Returns null when the root element is not a SolveRevitItem.
            if (!serializer.IsStartObject(reader)) return solveRevitItem;
            solveRevitItem = (SolveRevitItem)serializer.ReadObject(reader);
            RetrieveProperties(solveRevitItem);
        }
        catch (Exception ex)
        {
            Logger.LogWarning(ex);
            // Any read or rebuild failure gives null, the same result as a missing file.
            return null;
        }

        return solveRevitItem;
    }

    /// <summary>
    /// A serializable copy of the two ViewModel fields that ExportViews keeps.
    /// </summary>
    [DataContract]
    struct TempExportView
    {
        [DataMember] public string SourceViewName;
        [DataMember] public string OptSetcode;
    }

    /// <summary>
    /// lspecfile is set before anything else, which also sets ProjectDir. Both FileInfo arguments
    /// must be non-null, because their setters read FullName.
    /// </summary>
    public SolveRevitItem(SolveRequest request, string lspecfile, FileInfo SolveNonRevitFile, FileInfo SolveRevitFile, bool Mirror, bool ExportFBX,
        bool ExportIFC)
    {
        Request = request;
        this.lspecfile = lspecfile;
        this.SolveNonRevitFile = SolveNonRevitFile;
        this.SolveRevitFile = SolveRevitFile;
        this.Mirror = Mirror;
        this.ExportFBX = ExportFBX;
        this.ExportIFC = ExportIFC;
        ExportViews = new List<ViewModel>();
    }

    /// <summary>
    /// Makes an item from just a Revit file: no lspecfile, so ProjectDir, OptSet and ProjectFile
    /// stay null.
    /// </summary>
    public SolveRevitItem(FileInfo SolveRevitFile)
    {
        Request = SolveRequest.None;
        SkipSolvingCloudModelPartial = true;
        this.SolveRevitFile = SolveRevitFile;
        ExportViews = new List<ViewModel>();
    }
}
