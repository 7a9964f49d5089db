using System;
using System.Collections.Generic;
using System.IO;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Structure;
using static GarbeRen.Common.GarbeRenXml;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Resolves the project's settings, user and solve-history file paths and the local processing
    /// folders. The path getters report failure as an empty string rather than by throwing.
    /// </summary>
    public static partial class GarbeRenDefaults
    {
        public const string CloudProcessingFolderName = "GarbeRen.CloudProcessing";
        public const string TempStorageFolderName = "TempStorage";
        public const string workspaceField = "WorkspaceLocation";
        public const string keepTempField = "KeepInTempFolder";
        public const string disableBackupLspecField = "DisableBackupLspecField";
        public const string includeGarberenXMLField = "IncludeGarberenXML";
        public const string includeUserXMLField = "IncludeUserXML";
        public const string includeHistoryXMLField = "IncludeHistoryXML";
        public const string includeConnectDbField = "IncludeConnectPendingDatabase";
        public const string ConnectPendingDatabaseFileName = "Connect.Pending.Uploads.s3db";
        public const string AutoDimFamilyName = "AutoDim(GarbeRen)";
        public const string AutoDimFamilyFileName = "AutoDim(GarbeRen).rfa";
        public const string AutoDimShowParam = "Show";
        public const int AutoDimShown = 1;
        public const int AutoDimHidden = 0;
        public const string AutoDimWallParam = "Wall";
        public const string AutoDimOpeningParam = "Opening";
        public const string SelectedOptionsListFamilyName = "Selected Options List";
        public const string SelectedOptionsListFamilyFileName = "Selected Options List.rfa";
        public static string DefaultPrimarySolveViewName = "*GarbeRen Solve*";
        public static string EditOptionsPaletteId = "{7DC8BDC3-769B-4C09-98AE-CE480F222995}";
        public static string QuickSheetsPaletteId = "{f70319dd-3462-4f3b-b6c2-618ede4c1e83}";
        public static string ServerPaletteId = "{51D82FE2-B8C6-4A47-9B89-A12770BB093F}";

        public static DirectoryInfo GetProjectDir(Document doc)
        {
            string garbeRenXML = GetGarbeRenXML(doc);
            // garbeRenXML may be a path that does not corresspond to the current document,
            // resultingin a FileInfo object with a .Directory value of Nothing, because
            // there is no ambiguity in the old path to what project that path corresponds.
            if (string.IsNullOrEmpty(garbeRenXML))
                return null;
            FileInfo lspec = new FileInfo(garbeRenXML);
            return lspec.Directory;
        }

        /// <summary>
        /// Subfolder of the cloud-processing folder, created on first use and reused afterwards.
        /// </summary>
        public static DirectoryInfo GetTempStorageDir()
        {
            var cloudProcessing = GetCloudProcessingDir();
            var d = new DirectoryInfo(cloudProcessing.FullName + $@"\{TempStorageFolderName}");
            if (!d.Exists)
                d.Create();
            return d;
        }

        /// <summary>
        /// Lives under LocalApplicationData\Temp\GarbeRen.CloudProcessing and is created on first
        /// use.
        /// </summary>
        public static DirectoryInfo GetCloudProcessingDir()
        {
            var tempPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), @"Temp");
            var d = new DirectoryInfo(tempPath + $@"\{CloudProcessingFolderName}");
            if (!d.Exists)
                d.Create();
            return d;
        }

        /// <summary>
        /// Strips the solved-set segment from the garberen.xml path to reach the project folder.
        /// "\SOLVED SETS" is tested before "\SOLVED" because the latter is its prefix. With the
        /// other order, only "\SOLVED" would be removed, leaving " SETS\...". Example:
        /// "P:\Lot\SOLVED SETS\A1\garberen.xml" with code "A1" gives "P:\Lot". A mirrored set uses
        /// the folder "M-A1". ost must be non-null whenever the path contains "\SOLVED SETS".
        /// </summary>
        public static DirectoryInfo GetSolvedProjectDir(Document doc, OptSet ost = null, bool isMirror = false)
        {
            var garbeRenPath = GetGarbeRenXML(doc);
            if (string.IsNullOrEmpty(garbeRenPath))
                return null;
            var maybeSs = default(string);
            if (garbeRenPath.Contains(@"\SOLVED SETS"))
            {
                if (isMirror)
                {
                    maybeSs = @"\SOLVED SETS\M-" + ost.Code;
                }
                else
                {
                    maybeSs = @"\SOLVED SETS\" + ost.Code;
                }
            }
            else if (garbeRenPath.Contains(@"\SOLVED"))
                maybeSs = @"\SOLVED";
            var path = new FileInfo(maybeSs is null ? garbeRenPath : garbeRenPath.Replace(maybeSs, ""));
            return path.Directory;
        }

        /// <summary>
        /// Returns the garberen.xml path beside the central model (workshared), beside the file
        /// itself (local), or under workspace + project folder (cloud). Returns "" for a null or
        /// never-saved document, missing cloud settings, a missing cloud folder, an empty central
        /// path, or any exception. On success it also initializes garbeRenXmlStateService with the
        /// path.
        /// </summary>
        public static string GetGarbeRenXML(Document doc)
        {
            string result;
            if (doc is object && !string.IsNullOrEmpty(doc.PathName))
            {
                var centralPath = "";
                if (doc.IsModelInCloud)
                {
                    var workingPath = SettingTools.GetAppSetting(workspaceField);
                    var projectFolder = SettingTools.GetGeneralProjectSetting(doc, SchemaProvider.GarbeRenProjectFolderSchema(), false);
                    if (string.IsNullOrEmpty(workingPath) || string.IsNullOrEmpty(projectFolder))
                        result = "";
                    else
                    {
                        try
                        {
                            // The two settings are joined without a separator, so one of them must
                            // carry it, e.g. "D:\Work" + "\Lot12" gives
                            // "D:\Work\Lot12\garberen.xml".
                            centralPath = Path.GetFullPath(workingPath + projectFolder) + "\\" + "garberen.xml";
                            var newFi = new FileInfo(centralPath);
                            // Only the folder's existence is checked, not the file's.
                            if (newFi.Directory.Exists)
                            {
                                // Call InitializeGarbeRenXmlDataAccess here to ensure every single first-time call to
                                // GetGarbeRenXML has completed fully, and that all the GarbeRen.Common classes
                                // that are accessed right after a non-cached request how have full access
                                // to the path that is needed for retrieving data or settings from garberen.xml.
                                garbeRenXmlStateService.InitializeGarbeRenXmlDataAccess(centralPath);
                                result = centralPath;
                            }
                            else
                            {
                                result = "";
                            }
                        }
                        catch (Exception ex)
                        {
                            Logger.LogWarning(ex);
                            result = "";
                        }
                    }
                }
                else
                {

                    if (doc.IsWorkshared)
                    {
                        var fmp = doc.GetWorksharingCentralModelPath();
                        // A workshared model with no central path yields "" instead of a path.
                        if (fmp.Empty)
                        {
                            result = "";
                            return result;
                        }

                        centralPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(fmp);
                    }
                    else
                    {
                        centralPath = doc.PathName;
                    }

                    try
                    {
                        // For workshared models the file sits beside the central model, not the
                        // local copy.
                        var fi = new FileInfo(centralPath);
                        var xmlPath = fi.DirectoryName + "\\" + @"garberen.xml";
                        // Call InitializeGarbeRenXmlDataAccess here to ensure every single first-time call to
                        // GetGarbeRenXML has completed fully, and that all the GarbeRen.Common classes
                        // that are accessed right after a non-cached request how have full access
                        // to the path that is needed for retrieving data or settings from garberen.xml.
                        garbeRenXmlStateService.InitializeGarbeRenXmlDataAccess(xmlPath);
                        result = xmlPath;
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning(ex);
                        result = "";
                    }
                }
            }
            else
            {
                result = "";
            }

            return result;
        }

        /// <summary>
        /// Lists every enum value. Three values get display names with spaces; the rest keep their
        /// identifier text.
        /// </summary>
        public static List<EnumModel> GetIntAutoDimWallModes()
        {
            var modes = new List<EnumModel>();
            foreach (IntAutoDimWallMode mode in Enum.GetValues(typeof(IntAutoDimWallMode)))
                modes.Add(new EnumModel(mode.ToString(), (int)mode));
            foreach (EnumModel mode in modes)
            {
                if (mode.Value == (int)IntAutoDimWallMode.ExteriorOnly)
                    mode.Name = "Exterior Only";
                else if (mode.Value == (int)IntAutoDimWallMode.InteriorOnly)
                    mode.Name = "Interior Only";
                else if (mode.Value == (int)IntAutoDimWallMode.BothSides)
                    mode.Name = "Both Sides";
            }

            return modes;
        }

        /// <summary>
        /// Formats with the "N" specifier, which adds group separators in the current culture.
        /// Example: ("1234.5", 2) gives "1,234.50" under en-US. Empty or unparseable input is
        /// formatted as 1, so (null, 2) gives "1.00".
        /// </summary>
        public static string FormatStringToDecimal(string val, int NumPlaces)
        {
            if (string.IsNullOrEmpty(val))
                val = string.Format("{0:N" + NumPlaces + "}", 1);
            else
            {
                try
                {
                    val = string.Format("{0:N" + NumPlaces + "}", Conversions.ToDouble(val));
                }
                catch (Exception ex)
                {
                    val = string.Format("{0:N" + NumPlaces + "}", 1);
                }
            }

            return val;
        }

        /// <summary>
        /// The replacement is case-sensitive and hits every occurrence, so a path that does not
        /// contain exactly "garberen.xml" comes back unchanged. The result is also registered with
        /// the state service.
        /// </summary>
        public static string GetLspecfileUser(string lspecfile)
        {
            var path = lspecfile.Replace("garberen.xml", $"garberen-{Environment.UserName}.xml");
            garbeRenXmlStateService.InitializeUserXmlDataAccess(path);
            return path;
        }

        /// <summary>
        /// SolveHistory.xml sits in the project folder; the path is registered with the state
        /// service before it is returned.
        /// </summary>
        public static string GetLspecSolveHistoryFilePath(Document doc)
        {
            Logger.LogDebug($"{nameof(GarbeRenDefaults)}.{nameof(GetLspecSolveHistoryFilePath)}");
            var project_dir = GarbeRenDefaults.GetProjectDir(doc);
            if (project_dir is null)
                return "";
            string solveHistoryPath = project_dir.FullName + @"\SolveHistory.xml";
            garbeRenXmlStateService.InitializeSolveHistoryXmlDataAccess(solveHistoryPath);
            return solveHistoryPath;
        }
    }
}
