using System.IO;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;

namespace GarbeRen.Revit
{
    public static partial class APSTools
    {
        /// <summary>
        /// Uploads one file into the cloud folder beside the solved model (a new version when an
        /// item of that name is there). The project's type decides whether it is uploaded as a
        /// BIM 360 item; a project that cannot be read uploads nothing. A failed upload is logged.
        /// </summary>
        public static void AddItemToWorker(string hubId, string projectId, string folderId, FileInfo fi)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(AddItemToWorker)}");
            APSProject project = GetAPSProject(hubId, projectId);
            if (project == null)
                return;
            bool isBim360 = project.Type.ToLower().Contains("bim360");
            if (!UploadItem(projectId, folderId, fi.FullName, isBim360))
                Logger.LogWarning($"{nameof(APSTools)}.{nameof(AddItemToWorker)}: upload of {fi.FullName} failed. {GetErrorMessage()}");
        }
    }
}
