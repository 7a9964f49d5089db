using GarbeRen.Common;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit
{
    /// <summary>
    /// The project's setting files and models in Autodesk Docs, through APSTools: the folder chosen
    /// in the settings (the AutodeskDocs element of garberen.xml) is the default target.
    /// </summary>
    public static partial class SettingTools
    {
        /// <summary>
        /// The selected setting files of the project, each with its name in the cloud folder:
        /// garberen.xml, the user's file, the solve history and the pending Connect database.
        /// </summary>
        private static List<string> XmlFiles(string lspecfile, bool includeGarberenXML, bool includeUserXML, bool includeHistoryXML, bool includeConnectDb)
        {
            string dir = Path.GetDirectoryName(lspecfile);
            var files = new List<string>();
            if (includeGarberenXML) files.Add(lspecfile);
            if (includeUserXML) files.Add(GarbeRenDefaults.GetLspecfileUser(lspecfile));
            if (includeHistoryXML) files.Add(Path.Combine(dir, "SolveHistory.xml"));
            if (includeConnectDb) files.Add(Path.Combine(dir, GarbeRenDefaults.ConnectPendingDatabaseFileName));
            return files;
        }

        /// <summary>
        /// Uploads the selected setting files that exist into the folder given, or into the folder
        /// chosen in the settings when the ids are empty. False when an upload fails.
        /// </summary>
        public static bool UploadXMLFiles(string lspecfile, bool includeGarberenXML, bool includeUserXML, bool includeHistoryXML, bool includeConnectDb, string hubId, string projectId, string folderId)
        {
            Logger.LogDebug($"{nameof(SettingTools)}.{nameof(UploadXMLFiles)}");
            if (string.IsNullOrEmpty(projectId)) projectId = GarbeRenXml.GetAutodeskDocsSelProjectSettings(lspecfile);
            if (string.IsNullOrEmpty(folderId)) folderId = GarbeRenXml.GetAutodeskDocsSelFolderSettings(lspecfile);

            bool result = true;
            foreach (string file in XmlFiles(lspecfile, includeGarberenXML, includeUserXML, includeHistoryXML, includeConnectDb).Where(File.Exists))
                result &= APSTools.UploadItem(projectId, folderId, file);
            return result;
        }

        /// <summary>
        /// Downloads the selected setting files from the folder given (or the one chosen in the
        /// settings) next to garberen.xml. False when a file is missing there or fails to download.
        /// </summary>
        public static bool DownloadXMLFiles(string lspecfile, bool includeGarberenXML, bool includeUserXML, bool includeHistoryXML, bool includeConnectDb, string projectId, string folderId)
        {
            Logger.LogDebug($"{nameof(SettingTools)}.{nameof(DownloadXMLFiles)}");
            if (string.IsNullOrEmpty(projectId)) projectId = GarbeRenXml.GetAutodeskDocsSelProjectSettings(lspecfile);
            if (string.IsNullOrEmpty(folderId)) folderId = GarbeRenXml.GetAutodeskDocsSelFolderSettings(lspecfile);

            bool result = true;
            foreach (string file in XmlFiles(lspecfile, includeGarberenXML, includeUserXML, includeHistoryXML, includeConnectDb))
                result &= APSTools.DownloadItem(projectId, folderId, file);
            return result;
        }

        /// <summary>
        /// True when a hub, project and folder are chosen and the folder is found in Autodesk Docs;
        /// otherwise the user is told and false returned.
        /// </summary>
        public static bool CheckSelectedAPSFolder(string hubId, string projectId, string folderId)
        {
            Logger.LogDebug($"{nameof(SettingTools)}.{nameof(CheckSelectedAPSFolder)}");
            if (string.IsNullOrEmpty(hubId) || string.IsNullOrEmpty(projectId) || string.IsNullOrEmpty(folderId))
            {
                MessageBox.Show("Select an Autodesk Docs hub, project and folder in the GarbeRen settings first.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information);
                return false;
            }
            if (APSTools.GetAPSFolder(hubId, projectId, folderId) == null)
            {
                MessageBox.Show("The Autodesk Docs folder chosen in the GarbeRen settings cannot be found. Choose it again and try again.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Information);
                return false;
            }
            return true;
        }

        /// <summary>CheckSelectedAPSFolder for the folder chosen in the project's settings.</summary>
        public static bool CheckAutodeskDocsFolderSelection(string lspecfile)
        {
            return CheckSelectedAPSFolder(GarbeRenXml.GetAutodeskDocsSelHubSettings(lspecfile),
                                          GarbeRenXml.GetAutodeskDocsSelProjectSettings(lspecfile),
                                          GarbeRenXml.GetAutodeskDocsSelFolderSettings(lspecfile));
        }

        /// <summary>
        /// Uploads the project's solved Revit models as cloud models into the folder chosen in the
        /// settings, then, when asked, the project's other files beside them.
        /// </summary>
        public static void UploadCloudModel(UIApplication app, Document doc, string lspecfile, bool includeNonRevitFiles)
        {
            Logger.LogDebug($"{nameof(SettingTools)}.{nameof(UploadCloudModel)}");
            if (!CheckAutodeskDocsFolderSelection(lspecfile)) return;
            string hubId = GarbeRenXml.GetAutodeskDocsSelHubSettings(lspecfile);
            string projectId = GarbeRenXml.GetAutodeskDocsSelProjectSettings(lspecfile);
            string folderId = GarbeRenXml.GetAutodeskDocsSelFolderSettings(lspecfile);
            DirectoryInfo diProj = new FileInfo(lspecfile).Directory;

            foreach (FileInfo model in APSTools.GetRevitModelFilesToUpload(diProj, true, null))
                APSTools.CloudModelUploadList.Enqueue(new SolveRevitItem(model) { lspecfile = lspecfile, SkipSolvingCloudModelPartial = true });
            SolveTools.UploadAsCloudModelForSolvedModelOnly(hubId, projectId, folderId, app, doc, showProgress: true);

            if (includeNonRevitFiles)
                SolveTools.UploadNonRevitFiles(app, lspecfile, diProj, true);
        }
    }
}
