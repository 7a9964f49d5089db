/*
 * Wraps Autodesk Platform Services data-management calls for the add-in. It lists hubs, projects,
 * folders and items, creates folders, uploads, downloads and deletes files, and picks the local
 * files to push to the cloud. Most service wrappers follow one sequence: refresh the token if it
 * is inactive, clear the shared status flags, attach HandleResponseError to
 * DataManagement.APSError for the length of the call, then check IsError, so GetErrorMessage can
 * afterwards describe what went wrong. Larger routines such as UploadItem,
 * UploadItemAlongSideSolvedModel and RemoveExcessAPSItems are built from the smaller lookups,
 * which nest their own attach and detach pairs. Version suffixes built from versionMark are
 * created by GetUniqueName and parsed back by GetSortKeyForVersion and GetBaseName to order and
 * group items when old versions are trimmed.
 */
using Autodesk.Forge.Model;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Logging;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Abstractions;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows;
using FileSystem = System.IO.Abstractions.FileSystem;
using GarbeRen.Common.Interfaces;

namespace GarbeRen.Revit
{
    public static partial class APSTools
    {
        /// <summary>
        /// Process-wide status flags shared by every wrapper below. ResetResponseError clears them
        /// before a request, HandleResponseError sets them from the reported status, and IsError
        /// and GetErrorMessage read them afterwards. Because they are static, they describe the
        /// latest request made through this class by any caller, including nested lookups inside a
        /// larger operation.
        /// </summary>
        public static bool IsNotLoggedIn  = false;
        public static bool IsUnauthorized = false;
        public static bool IsForbidden = false;
        public static bool IsNotFound = false;
        public static bool IsUnknownError = false;
        public static bool IsConflict = false;
        public static bool IsLocked = false;
        public static bool IsApiDownOrUpgrade = false;
        public static bool IsReachRateLimit = false;
        public static bool IsApiTemporaryError = false;
        public static bool IsInvalidInput = false;

        public const string MainFolder = "Project Files";
        /// <summary>
        /// Returned by GetUserInformation when OAuthHandler.User is null.
        /// </summary>
        public const string NotAvailableContent = "N/A";
        /// <summary>
        /// Matched with Contains against an item's Type string, so any type that merely includes
        /// this text counts as a Revit cloud model in GetAPSItems and UploadItem.
        /// </summary>
        public const string RevitCloudModelType = "C4RModel";
        /// <summary>
        /// Marker placed between a base name and its version number. For example, "Lot12-lsV3" is
        /// version 3 of "Lot12". GetUniqueName, GetSortKeyForVersion and GetBaseName all depend on
        /// this exact text.
        /// </summary>
        public const string versionMark = "lsV";

        public static Queue<SolveRevitItem> CloudModelUploadList = new Queue<SolveRevitItem>();

        public static DataManagement dataManagementService = null;
        /// <summary>
        /// Only token refresh goes through this instance; the token passed to every request is read
        /// from the static TokenHandler.CurrentToken.
        /// </summary>
        public static TokenHandler _tokenHandler = new TokenHandler();
        /// <summary>
        /// Used by the two GetXxxFilesToUpload methods to list paths. Only the path list comes from
        /// this provider; the FileInfo objects built from those paths use System.IO directly.
        /// </summary>
        public static IFileSystem _fileSystemProvider = new FileSystem();
        /// <summary>
        /// ShowErrorMessage and ShowErrorWhenThereIsNoHubs display through this replaceable field,
        /// whereas UploadItemAlongSideSolvedModel calls MessageBox.Show directly.
        /// </summary>
        public static IMessageBoxService _messageBoxService = new MessageBoxService();


        /// <summary>
        /// Hands out the assigned dataManagementService when there is one; otherwise it builds a
        /// new DataManagement on each call, so in that case nothing is shared between requests.
        /// </summary>
        private static DataManagement CreateDataManagementService()
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(CreateDataManagementService)}");

            if (dataManagementService == null)
                return new DataManagement();
            else
                return dataManagementService;
        }

        /// <summary>
        /// Every flag is reassigned from the status code, so at most one of them is true after a
        /// call. A status of 0 counts as an unknown error. IsNotLoggedIn follows whether a token
        /// exists, not the status code.
        /// </summary>
        public static void HandleResponseError(object sender, APSErrorEventArgs e)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(HandleResponseError)}");

            IsUnauthorized = e.StatusCode == System.Net.HttpStatusCode.Unauthorized;
            IsForbidden = e.StatusCode == System.Net.HttpStatusCode.Forbidden;
            IsNotFound = e.StatusCode == System.Net.HttpStatusCode.NotFound;
            IsConflict = e.StatusCode == System.Net.HttpStatusCode.Conflict;
            IsLocked = e.StatusCode == (System.Net.HttpStatusCode)423;
            IsReachRateLimit = e.StatusCode == (System.Net.HttpStatusCode)429;
            IsApiTemporaryError = e.StatusCode == System.Net.HttpStatusCode.InternalServerError;
            IsApiDownOrUpgrade = e.StatusCode == System.Net.HttpStatusCode.BadGateway;
            IsInvalidInput = e.StatusCode == System.Net.HttpStatusCode.BadRequest;
            // A status of 0 (no HTTP status) or any status not named above counts as unknown.
            IsUnknownError = !(IsUnauthorized || IsForbidden || IsNotFound || IsConflict || IsLocked || IsReachRateLimit || IsApiTemporaryError || IsApiDownOrUpgrade || IsInvalidInput);

            // IsNotLoggedIn comes from the shared token, not from e. A 401 arriving while a token
            // exists therefore leaves IsNotLoggedIn false and sets IsUnauthorized to true.
            if (TokenHandler.CurrentToken == null)
                IsNotLoggedIn = true;

            else
            {
                IsNotLoggedIn = false;
            }

        }

        /// <summary>
        /// IsNotLoggedIn is left out here because IsError and HandleResponseError recompute it from
        /// the token every time.
        /// </summary>
        private static void ResetResponseError()
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(ResetResponseError)}");

            IsUnknownError = false;
            IsUnauthorized = false;
            IsForbidden = false;
            IsNotFound = false;
            IsConflict = false;
            IsLocked = false;
            IsReachRateLimit = false;
            IsApiTemporaryError = false;
            IsApiDownOrUpgrade = false;
            IsInvalidInput = false;
        }

        /// <summary>
        /// Downloads the cloud item whose name equals the file name of filePath from the given
        /// folder. The steps run in order: find the item, take its storage id, get a signed S3
        /// download URL, then write the file. Any empty result stops early and returns false, and
        /// the status flags stay available to GetErrorMessage. The local name defaults to that of
        /// filePath and the directory to filePath's own, with fileName and destFilePath overriding
        /// them.
        /// </summary>
        public static bool DownloadItem(string projectId,
                                        string folderId,
                                        string filePath,
                                        string fileName = "",
                                        string destFilePath = "")
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(DownloadItem)}");

            bool result = true;

            if (!_tokenHandler.IsTokenActive())
                _tokenHandler.RefreshToken();

            ResetResponseError();
            // The subscription lasts for the whole download, so the flags describe only errors
            // raised while it runs. Nested wrappers such as GetAPSItems add and remove their own
            // subscription. Removing a delegate takes off one matching entry, so this outer one
            // stays attached until the matching removal.
            DataManagement.APSError += HandleResponseError;

            string fileNameCloud = Path.GetFileName(filePath);

            //get the item to download
            var items = GetAPSItems(projectId, folderId).Where(item => item.Name == fileNameCloud).ToList();
            // GetAPSItems returns an empty list on error, so a failed listing and a missing file
            // both end here. result is still true at this point, so !result yields false.
            if (!items.Any())
            {
                DataManagement.APSError -= HandleResponseError;
                return !result;
            }

            // Name matching is exact and case-sensitive. When several items share the name, the
            // first one in the listing is used.
            var fileToDownload = items.FirstOrDefault();
            // Only the part after the last slash of StorageId is used as the object key for the
            // signed URL. An empty value stops the download before any URL is requested.
            string storageId = Path.GetFileName(fileToDownload.StorageId);

            if (string.IsNullOrEmpty(storageId))
            {
                DataManagement.APSError -= HandleResponseError;
                return !result;
            }

            //get the s3 url for download
            var dm = CreateDataManagementService();
            var url = dm.GetSignedS3URLForDownload(TokenHandler.CurrentToken, storageId);
            if (string.IsNullOrEmpty(url))
            {
                DataManagement.APSError -= HandleResponseError;
                return !result;
            }

            string fileNameLocal = Path.GetFileName(filePath);
            if (!string.IsNullOrEmpty(fileName))
                fileNameLocal = fileName;

            string dirName = Path.GetDirectoryName(filePath);
            // destFilePath is used only when that directory already exists. Otherwise the file
            // goes to the directory of filePath with no error.
            if (!string.IsNullOrEmpty(destFilePath) &&
                Directory.Exists(destFilePath))
                dirName = destFilePath;

            //download the file
            //we used filePath as target download filepath and in AddSolvedModelToSolvedCategoryAndXrayCategory(), we rely on LinkedLaunchPath
            bool downLoadFileResult = dm.DownloadFile(url, dirName, fileNameLocal);
            if (!downLoadFileResult)
            {
                DataManagement.APSError -= HandleResponseError;
                return !result;
            }

            result = downLoadFileResult;

            DataManagement.APSError -= HandleResponseError;
            return result;
        }

        /// <summary>
        /// Uploads filePath into the folder through a chain of service calls: get a storage object
        /// key for the file name, fetch a signed upload URL, send the bytes, complete the upload to
        /// get an object id, and attach that object as a version. Each step needs the previous
        /// step's value, and any empty result returns false. A new name gets its first version. An
        /// existing item with the same name gets a new version unless it is a Revit cloud model or
        /// has no id.
        /// </summary>
        public static bool UploadItem(string projectId, string folderId, string filePath, bool isBim360 = true)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(UploadItem)}");

            bool result = true;

            if (!_tokenHandler.IsTokenActive())
                _tokenHandler.RefreshToken();

            ResetResponseError();
            DataManagement.APSError += HandleResponseError;

            string fileName = Path.GetFileName(filePath);

            // The lookup runs before the upload because its result decides below between
            // CreateFirstVersion and UpdateVersion.
            var items = GetAPSItems(projectId, folderId).Where(item => item.Name == fileName).ToList();
            bool isFind = items.Any();

            var dm = CreateDataManagementService();
            var targetId = dm.GetObjectKey(TokenHandler.CurrentToken, projectId, folderId, fileName);
            if (string.IsNullOrEmpty(targetId))
            {
                DataManagement.APSError -= HandleResponseError;
                return !result;
            }

            var s3Url = dm.GetSignedS3URL(TokenHandler.CurrentToken, targetId);
            // Only the first of the returned URLs is handed to UploadFile.
            if (s3Url == null || !s3Url.Urls.Any())
            {
                DataManagement.APSError -= HandleResponseError;
                return !result;
            }

            bool uploadResult = dm.UploadFile(filePath, s3Url.Urls.FirstOrDefault());
            if (!uploadResult)
            {
                DataManagement.APSError -= HandleResponseError;
                return !result;
            }

            // UploadKey from the signed-URL response links this completion call to the upload just
            // made.
            var objectId = dm.CompleteUpload(TokenHandler.CurrentToken, targetId, s3Url.UploadKey);
            if (string.IsNullOrEmpty(objectId))
            {
                DataManagement.APSError -= HandleResponseError;
                return !result;
            }

            if (!isFind)
                uploadResult = dm.CreateFirstVersion(TokenHandler.CurrentToken, projectId, folderId, objectId, fileName, isBim360);

            else
            {
                //ignore null item
                var existingItem = items.FirstOrDefault();

                //ignore cloud rvt model
                bool isAPSRevitCloudModel = existingItem.Type.Contains(RevitCloudModelType);

                //exception handling
                //item id could be null
                //file could be cloud rvt file
                //we only create the first version and doesn't upload this file to the 3rd party service platform (cloud)
                if (!string.IsNullOrEmpty(existingItem.Id) &&
                    !isAPSRevitCloudModel)
                    uploadResult = dm.UpdateVersion(TokenHandler.CurrentToken, projectId, existingItem.Id, objectId, fileName, isBim360);
            }

            // When the existing item is a Revit cloud model or has an empty id, no version call
            // runs. uploadResult then keeps the true value from UploadFile, so the method returns
            // true without adding a version.
            result = uploadResult;

            DataManagement.APSError -= HandleResponseError;
            return result;
        }

        /// <summary>
        /// Uploads each local file into the cloud folder that mirrors its local category folder. It
        /// walks the list from the end and removes every file it attempts, whether the upload
        /// succeeds or fails. Files whose target folder cannot be resolved are skipped and stay in
        /// the caller's list, and all files stay when the project lookup fails. With showProgress
        /// false, each failure is appended to SolveHistory.xml beside lspecfile. With showProgress
        /// true, failures are gathered and shown together at the end.
        /// </summary>
        public static void UploadItemAlongSideSolvedModel(string hubId,
                                                          string projectId,
                                                          string startingFolderId,
                                                          UIApplication app,
                                                          List<FileInfo> files,
                                                          string lspecfile,
                                                          bool showProgress = false)
        {
            // Compared with showProg below, so the failure-collecting branch runs exactly when
            // showProgress is true.
            const bool ReportFailures = true;

            Logger.LogDebug($"{nameof(APSTools)}.{nameof(UploadItemAlongSideSolvedModel)}");

            var progress = ExtApp.thisApp.SolveMultipleProjectsProgress;
            var showProg = showProgress;
            var failedFiles = new List<FileInfo>();

            // Any open progress window is closed and an upload window sized to files.Count is
            // opened. progress is then read again from ExtApp.thisApp, so the window updated in
            // the loop is the new one.
            if (showProgress)
            {
                progress?.Close();
                ExtApp.thisApp.ShowUploadingProgress(app, files.Count);
                progress = ExtApp.thisApp.SolveMultipleProjectsProgress;
                progress.Message = "Uploading Other File Types";
            }

            // The project is looked up once to compute isBIM360Project, which is passed to every
            // UploadItem call. A case-insensitive test finds "bim360" in the project type. A null
            // project ends the method before any file is touched.
            var currentProject = GetAPSProject(hubId, projectId);
            if (currentProject == null)
                return;

            var isBIM360Project = currentProject.Type.ToLower().Contains("bim360");

            //we use back loop here
            for (int i = files.Count - 1; i >= 0; i--)
            {
                // Walking backwards lets files.RemoveAt(i) shrink the list without shifting the
                // indexes still to visit.
                var fi = files[i];

                // TopDirectoryOnly is passed through to the folder lookups here, unlike the
                // AllDirectories default of GetTargetSolvedFolderId.
                var targetSolvedFolderId = GetTargetSolvedFolderId(fi, hubId, projectId, startingFolderId, SearchOption.TopDirectoryOnly);
                if (string.IsNullOrEmpty(targetSolvedFolderId))
                {
                    continue;
                }

                var uploadResult = UploadItem(projectId, targetSolvedFolderId, fi.FullName, isBIM360Project);
                if (!uploadResult)
                {
                    // showProg is a copy of showProgress, so this branch is the case with no
                    // progress window.
                    if (!showProg)
                    {
                        //write to solve history
                        {
                            // A fresh SolveLog replaces ExtApp.thisApp.sl for every failed file,
                            // and each one is written to the history separately.
                            ExtApp.thisApp.sl = new SolveLog(SolveRequest.None);
                            var sl = ExtApp.thisApp.sl;
                            sl.Failed = true;
                            sl.ProjectFileName = Path.GetFileNameWithoutExtension(fi.Name);
                            sl.SolvedFilePath = fi.FullName;
                            sl.User = Environment.UserName;

                            // GetErrorMessage reads the flags left by the failed UploadItem call,
                            // so the text reflects the last failing request inside it. An empty
                            // message adds no failure entry.
                            if (!string.IsNullOrEmpty(GetErrorMessage()))
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new GarbeRen.Common.Models.FailureMessage("An error occurred while uploading files.", "Error uploading file: " + GetErrorMessage()));

                            // The history file is placed in the directory that contains lspecfile.
                            var diProj = new FileInfo(lspecfile).Directory;
                            sl.UpdateSolveHistory(diProj.FullName + "\\SolveHistory.xml");
                        }
                    }
                    else
                    {
                        if (showProg == ReportFailures)
                        {
                            failedFiles.Add(fi);
                        }
                    }
                }

                // Reached after both successes and failures. After the loop, only the skipped
                // files remain in the caller's list.
                files.RemoveAt(i);

                if (showProgress)
                {
                    progress.IsSolving = true;
                    // Elapsed time is measured from the StartTime of the window opened above.
                    progress.ElapsedTime = DateAndTime.Now.Subtract(progress.StartTime);
                    progress.CurrentValue += 1;
                    progress.WakeUp();
                }
            }

            if (showProgress)
                progress.IsSolving = false;

            // Failures are listed in a message box only when a progress window was used. Otherwise
            // they were already written to the solve history.
            if (showProg &&
                failedFiles.Any())
            {
                StringBuilder failMessage = new StringBuilder();
                failMessage.AppendLine("The following files have failed to upload:");
                failedFiles.ForEach(fi => failMessage.AppendLine($"- File Info: {fi.FullName}"));

                MessageBox.Show(failMessage.ToString(),
                    "An error occurred while uploading files",
                    System.Windows.MessageBoxButton.OK,
                    System.Windows.MessageBoxImage.Warning);
            }
        }

        /// <summary>
        /// Picks a name that is not yet taken among the starting folder's subfolders, then finds or
        /// creates a folder with that name. For example, with "Job" and "Job-lsV1" present, a job
        /// named "Job" gets the folder "Job-lsV2". Returns null when both the lookup and the
        /// creation fail.
        /// </summary>
        public static APSFolder CreateAPSJobFolder(string hubId,
                                                  string projectId,
                                                  string startingFolderId,
                                                  string jobName)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(CreateAPSJobFolder)}");

            string folderName = GetUniqueFolderName(hubId, projectId, startingFolderId, jobName);
            APSFolder projJobFolder = GetOrCreateAPSFolder(hubId, projectId, startingFolderId, folderName);

            return projJobFolder;
        }

        /// <summary>
        /// Returns baseName when no item name contains it, ignoring case, or when it appears only
        /// inside longer names such as "Lot12A". Otherwise the numbered names "baseName-lsVn"
        /// decide the result. With "Lot12", "Lot12-lsV1" and "Lot12-lsV4" present, the result is
        /// "Lot12-lsV5". With only "Lot12" present, it is "Lot12-lsV1". Gaps in the numbering are
        /// not reused, and a null items list returns baseName.
        /// </summary>
        private static string GetUniqueName<T>(IEnumerable<T> items, string baseName, Func<T, string> nameExtractor)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetUniqueName)}");

            int index = 1;
            var uniqueName = baseName;

            if (items != null &&
                    items.Any(item => nameExtractor(item).ToLower().Contains(baseName.ToLower())))
            {
                // The regex is unanchored and case-sensitive. A name such as "XLot12-lsV9"
                // therefore counts toward the highest number, while "lot12-lsV9" does not.
                var pattern = $@"{Regex.Escape(baseName)}-{versionMark}(\d+)";
                var regex = new Regex(pattern);
                var versions = items
                                    .Where(item => regex.IsMatch(nameExtractor(item)))
                                    .Select(item => regex.Match(nameExtractor(item)));
                
                // existing matters only when no numbered name exists. In that case an exact,
                // case-insensitive match of baseName moves the result to version 1.
                var existing = items
                                    .Any(item => nameExtractor(item)
                                                    .Equals(baseName, StringComparison.OrdinalIgnoreCase));

                if (versions.Any())
                {
                    // int.Parse throws OverflowException when the digits exceed int.MaxValue.
                    var indexes = versions.Select(match => int.Parse(match.Groups[1].Value)).ToList();
                    index = indexes.Max() + 1;
                }
                else
                {
                    if (existing)
                        return $"{baseName}-{versionMark}1";
                    else
                        return baseName;
                }

                uniqueName = $"{baseName}-{versionMark}{index}";
            }

            return uniqueName;
        }

        /// <summary>
        /// Lists only the direct subfolders of folderId. When that listing fails, GetAPSFolders
        /// returns null and GetUniqueName returns baseName unchanged.
        /// </summary>
        private static string GetUniqueFolderName(string hubId, string projectId, string folderId, string baseName)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetUniqueFolderName)}");

            List<APSFolder> allFolders = GetAPSFolders(hubId, projectId, folderId);

            string uniqueName = GetUniqueName(allFolders, baseName, folder => folder.Name);

            return uniqueName;
        }

        /// <summary>
        /// Compares only items whose extension is exactly ".rvt" (case-sensitive), using
        /// NameWithoutExtension. A base "Tower" with "Tower.rvt" present yields "Tower-lsV1", while
        /// other file types with the same stem are ignored. The returned name has no extension.
        /// </summary>
        public static string GetUniqueCloudModelName(string projectId, string folderId, string baseName)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetUniqueCloudModelName)}");

            List<APSItem> items = GetAPSItems(projectId, folderId);
            var cloudModels = items
                                    .Where(item => Path.GetExtension(item.Name) == ".rvt")
                                    .ToList();

            return GetUniqueName(cloudModels, baseName, item => item.NameWithoutExtension);
        }

        /// <summary>
        /// Maps a local file to the id of the cloud folder it should go into, creating missing
        /// folders on the way. Files in a Solved or Xray category folder go to the folder of the
        /// same name under startingFolderId. Files in a subfolder of the OptionSets category go to
        /// a subfolder of the same name inside the cloud OptionSets folder. Returns an empty string
        /// when the file is in none of these or a folder can be neither found nor created.
        /// </summary>
        public static string GetTargetSolvedFolderId(FileInfo fi,
                                                     string hubId,
                                                     string projectId,
                                                     string startingFolderId,
                                                     SearchOption searchOpt = SearchOption.AllDirectories)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetTargetSolvedFolderId)}");

            string targetFolderId = "";

            var folderName = GetSolvedFolderOfFile(fi);
            if (string.IsNullOrEmpty(folderName))
                return "";

            // Compared with ==, so the category names must match exactly, including case.
            if (folderName == GarbeRenDefaults.SolvedCategory)
            {
                var targetFolder = GetOrCreateAPSFolder(hubId, projectId, startingFolderId, folderName, searchOpt);
                if (targetFolder != null)
                    targetFolderId = targetFolder.Id;
            }
            else if (folderName == GarbeRenDefaults.OptionSetsCategory)
            {
                var targetBaseFolder = GetOrCreateAPSFolder(hubId, projectId, startingFolderId, folderName, searchOpt);
                if (targetBaseFolder == null)
                    return "";

                // The second level is named after the file's own local directory and is looked up
                // under the cloud OptionSets folder, not under startingFolderId.
                var targetFolder = GetOrCreateAPSFolder(hubId, projectId, targetBaseFolder.Id, fi.Directory.Name, searchOpt);
                if (targetFolder != null)
                    targetFolderId = targetFolder.Id;
            }
            else if (folderName == GarbeRenDefaults.OptionSetsXrayCategory)
            {
                var targetFolder = GetOrCreateAPSFolder(hubId, projectId, startingFolderId, folderName, searchOpt);
                if (targetFolder != null)
                    targetFolderId = targetFolder.Id;
            }

            return targetFolderId;
        }

        /// <summary>
        /// Looks the name up first, so repeated calls reuse an existing folder instead of creating
        /// another. Creation always happens directly under startingFolderId, whatever searchOpt is.
        /// Null comes back only when both steps fail.
        /// </summary>
        private static APSFolder GetOrCreateAPSFolder(string hubId,
                                                      string projectId,
                                                      string startingFolderId,
                                                      string folderName,
                                                      SearchOption searchOpt = SearchOption.AllDirectories)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetOrCreateAPSFolder)}");

            var targetFolder = GetAPSFolder(hubId, projectId, startingFolderId, folderName, searchOpt);
            if (targetFolder == null)
                targetFolder = CreateAPSFolder(hubId, projectId, startingFolderId, folderName);

            return targetFolder;
        }

        /// <summary>
        /// The checks run in this order, so a file whose own folder has the Solved name is classed
        /// as Solved even if its parent has the OptionSets name. Only the option-sets case looks at
        /// the parent directory; the other two test the file's own directory. An empty string means
        /// the file belongs to no category.
        /// </summary>
        private static string GetSolvedFolderOfFile(FileInfo fi)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetSolvedFolderOfFile)}");

            var diSolved = fi.Directory;
            if (diSolved.Name == GarbeRenDefaults.SolvedCategory)
                return GarbeRenDefaults.SolvedCategory;
            else if (fi.Directory.Parent.Name == GarbeRenDefaults.OptionSetsCategory)
                return GarbeRenDefaults.OptionSetsCategory;
            else if (diSolved.Name == GarbeRenDefaults.OptionSetsXrayCategory)
                return GarbeRenDefaults.OptionSetsXrayCategory;
            return "";
        }

        /// <summary>
        /// Deletes older versions in selFolder so that at most versionsToKeep items remain per base
        /// name. Items are grouped by GetBaseName, so "Lot12.rvt", "Lot12-lsV1.rvt" and
        /// "Lot12-lsV2.rvt" form one group, and with versionsToKeep 1 the first two are deleted. A
        /// versionsToKeep of 0 or less removes every item in every group. Returns false if any
        /// delete fails, but every candidate is still attempted.
        /// </summary>
        public static bool RemoveExcessAPSItems(string lspecfile,
                                                APSFolder selFolder,
                                                int versionsToKeep)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(RemoveExcessAPSItems)}");

            bool success = true;

            if (!_tokenHandler.IsTokenActive())
                _tokenHandler.RefreshToken();

            ResetResponseError();
            DataManagement.APSError += HandleResponseError;

            // A failed listing gives an empty list, so nothing is deleted and the method returns
            // true.
            var items = GetAPSItems(selFolder.ProjectId, selFolder.Id);
            // The sort puts lower version numbers (the unversioned name first) at the front. Groups
            // keep this order, so Take picks the oldest entries of each group.
            var sortedItems = items.OrderBy(item => GetSortKeyForVersion(item.NameWithoutExtension)).ToList();

            // The sort key reads NameWithoutExtension, while GetItemGroups groups by the full
            // Name. As a result, "Lot12.rvt" and "Lot12.pdf" land in different groups. OrderBy is
            // stable, so items with equal keys keep the order of the listing.
            var groupedItems = GetItemGroups(sortedItems);
            var itemsToDelete = new List<APSItem>();

            foreach (var key in groupedItems.Keys)
            {
                if (groupedItems[key].Count <= versionsToKeep)
                    continue;

                // Take removes from the front of each group. For a group of 5 with versionsToKeep
                // 2, the first 3 are deleted.
                var keysToDelete = groupedItems[key]
                                        .Take(groupedItems[key].Count - versionsToKeep)
                                        .Select(item => item)
                                        .ToList();
                itemsToDelete.AddRange(keysToDelete);
            }

            // ToList makes every delete run here. DeleteAPSItem resets the flags and attaches its
            // own handler, so afterwards the flags reflect only the last delete.
            var deletedFailedItems = itemsToDelete.Where(item => !DeleteAPSItem(item.ProjectId, item.Id)).ToList();
            if (deletedFailedItems.Any())
                success = false;

            DataManagement.APSError -= HandleResponseError;
            return success;
        }

        /// <summary>
        /// Splits the text on hyphens. When the last piece parses as an int, it returns the rest of
        /// the text and the negated number, so sorting ascending puts higher numbers first.
        /// "Tower-B-12" gives ("Tower-B", -12). A name whose last piece is not a whole number
        /// returns (item, 0).
        /// </summary>
        public static Tuple<string, int> GetSortKey(string item)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetSortKey)}");

            string[] splitArray = item.Split('-');
            string textPart = item;
            int index = 0;
            // Versioned.IsNumeric alone accepts forms such as "3.5"; the int.TryParse that follows
            // limits the suffix to whole numbers in int range.
            if (Versioned.IsNumeric(splitArray.Last()) && int.TryParse(splitArray.Last(), out int parsed))
            {
                textPart = string.Join("-", splitArray.Take(splitArray.Length - 1));
                index = splitArray.Length > 1 ? parsed : int.MinValue;
            }

            return new Tuple<string, int>(textPart, 0 - index);
        }

        /// <summary>
        /// Returns the number after the last versionMark, so "Lot12-lsV3" gives 3 and "Lot12" gives
        /// 0, and ascending order puts the unversioned name first. Text after the mark that is not
        /// a whole number, as in "Lot12-lsV3b", also gives 0. A name that is entirely numeric with
        /// no mark gives int.MinValue. Unlike GetBaseName, no hyphen is needed before the mark.
        /// </summary>
        public static int GetSortKeyForVersion(string item)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetSortKeyForVersion)}");

            string[] splitArray = item.Split(new string[] { versionMark }, StringSplitOptions.None);
            int index = 0;
            if (Versioned.IsNumeric(splitArray.Last()) && int.TryParse(splitArray.Last(), out int parsed))
                index = splitArray.Length > 1 ? parsed : int.MinValue;

            return index;
        }

        /// <summary>
        /// Builds one list per base name in input order, so the order RemoveExcessAPSItems sorted
        /// into is kept inside each group. Keys keep the extension and are compared
        /// case-sensitively. "Lot12-lsV2.rvt" joins "Lot12.rvt", but "lot12.rvt" starts its own
        /// group.
        /// </summary>
        public static Dictionary<string, List<APSItem>> GetItemGroups(List<APSItem> items)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetItemGroups)}");

            var groupedItems = new Dictionary<string, List<APSItem>>();

            foreach (var item in items)
            {
                string baseName = GetBaseName(item.Name);

                if (!groupedItems.ContainsKey(baseName))
                    groupedItems[baseName] = new List<APSItem>();

                groupedItems[baseName].Add(item);
            }

            return groupedItems;
        }

        /// <summary>
        /// Strips a trailing "-lsV&lt;digits&gt;" from the name before the extension and puts the
        /// extension back, so "Lot12-lsV3.rvt" becomes "Lot12.rvt". Any other shape comes back
        /// unchanged, including "Lot12-lsV3b.rvt", "Lot12-lsV.rvt" and a name that starts with
        /// "-lsV".
        /// </summary>
        private static string GetBaseName(string text)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetBaseName)}");

            var nameExcludingExtension = Path.GetFileNameWithoutExtension(text);
            var suffix = GetLastHyphenAndSuffix(nameExcludingExtension);

            if (String.IsNullOrEmpty(suffix))
                return text;

            if (IsHyphenNumberPattern(suffix))
                return TrimLastHyphenAndSuffix(nameExcludingExtension) + Path.GetExtension(text);

            return text;
        }

        /// <summary>
        /// Returns everything from the last "-lsV" onward, such as "-lsV3" for "Lot12-lsV3". A mark
        /// at index 0 is treated as absent, so a base name is never left empty.
        /// </summary>
        private static string GetLastHyphenAndSuffix(string text)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetLastHyphenAndSuffix)}");

            int lastHyphenIndex = text.LastIndexOf($"-{versionMark}");
            if (lastHyphenIndex >= 0 && lastHyphenIndex > 0)
                return text.Substring(lastHyphenIndex);
            else
                return "";
        }

        /// <summary>
        /// Uses the same search as GetLastHyphenAndSuffix, so the two split a name at the same
        /// index; "Lot12-lsV3" becomes "Lot12".
        /// </summary>
        private static string TrimLastHyphenAndSuffix(string text)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(TrimLastHyphenAndSuffix)}");

            int lastHyphenIndex = text.LastIndexOf($"-{versionMark}");
            if (lastHyphenIndex >= 0 && lastHyphenIndex > 0)
                return text.Substring(0, lastHyphenIndex);

            return text;
        }

        /// <summary>
        /// The pattern is anchored at both ends, so only a suffix made of a hyphen, the mark and
        /// one or more digits passes. "-lsV12" passes and "-lsV12a" fails.
        /// </summary>
        private static bool IsHyphenNumberPattern(string text)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(IsHyphenNumberPattern)}");

            var pattern = $@"^(-){versionMark}(\d+)$";
            Match match = Regex.Match(text, pattern);

            if (match.Success) return true;
            else return false;
        }

        /// <summary>
        /// Returns the result of DataManagement.DeleteItem directly without consulting IsError. The
        /// flags set during the call stay available to GetErrorMessage.
        /// </summary>
        public static bool DeleteAPSItem(string projectId, string itemId)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(DeleteAPSItem)}");

            bool result = true;

            if (!_tokenHandler.IsTokenActive())
                _tokenHandler.RefreshToken();

            ResetResponseError();
            DataManagement.APSError += HandleResponseError;

            var dm = CreateDataManagementService();
            result = dm.DeleteItem(TokenHandler.CurrentToken, projectId, itemId);

            DataManagement.APSError -= HandleResponseError;
            return result;
        }

        /// <summary>
        /// Resolves the project first because CreateFolder needs its Id and Type. The service call
        /// uses apsProject.Id, while the returned APSFolder is tagged with the hubId and projectId
        /// passed in. Returns null when the project lookup fails or an error flag is set after
        /// creation.
        /// </summary>
        public static APSFolder CreateAPSFolder(string hubId,
                                                string projectId,
                                                string folderParentId,
                                                string newFolderName)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(CreateAPSFolder)}");

            if (!_tokenHandler.IsTokenActive())
                _tokenHandler.RefreshToken();

            ResetResponseError();
            DataManagement.APSError += HandleResponseError;

            var apsProject = GetAPSProject(hubId, projectId);
            if (apsProject == null)
            {
                DataManagement.APSError -= HandleResponseError;
                return null;
            }

            var dm = CreateDataManagementService();
            Folder folder = dm.CreateFolder(TokenHandler.CurrentToken,
                                            hubId,
                                            apsProject.Id,
                                            apsProject.Type,
                                            folderParentId,
                                            newFolderName);
            // IsError decides failure, not a null check on folder. An error event during creation
            // returns null, and so does a missing token.
            if (IsError())
            {
                DataManagement.APSError -= HandleResponseError;
                return null;
            }

            APSFolder result = new APSFolder(hubId, projectId, folder);

            DataManagement.APSError -= HandleResponseError;
            return result;
        }

        /// <summary>
        /// Lists the direct subfolders of folderId and wraps each one in an APSFolder tagged with
        /// the hub and project. Returns null, not an empty list, when an error flag is set or the
        /// response is null.
        /// </summary>
        public static List<APSFolder> GetAPSFolders(string hubId, string projectId, string folderId)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetAPSFolders)}");

            if (!_tokenHandler.IsTokenActive())
                _tokenHandler.RefreshToken();

            ResetResponseError();
            DataManagement.APSError += HandleResponseError;

            var dm = CreateDataManagementService();
            TopFolders folders = dm.GetSubFolders(TokenHandler.CurrentToken, projectId, folderId);
            if (IsError() || folders == null)
            {
                DataManagement.APSError -= HandleResponseError;
                return null;
            }

            List<APSFolder> results = new List<APSFolder>(folders.Data
                                        .Select(folder => new APSFolder(hubId, projectId, folder))
                                        .ToList());

            DataManagement.APSError -= HandleResponseError;
            return results;
        }

        /// <summary>
        /// Unlike the other listing methods, this one returns an empty list on error, so an empty
        /// folder and a failed request look the same except through the flags. Entries whose Type
        /// contains RevitCloudModelType are rebuilt as APSRevitCloudModel, which the type checks in
        /// GetOptionSetsFolders rely on.
        /// </summary>
        public static List<APSItem> GetAPSItems(string projectId, string folderId)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetAPSItems)}");

            if (!_tokenHandler.IsTokenActive())
                _tokenHandler.RefreshToken();

            ResetResponseError();
            DataManagement.APSError += HandleResponseError;

            var results = new List<APSItem>();
            var dm = CreateDataManagementService();
            var items = dm.GetItemsInFolder(TokenHandler.CurrentToken, projectId, folderId);
            if (IsError())
            {
                DataManagement.APSError -= HandleResponseError;
                return results;
            }

            foreach (var entry in items)
            {
                var item = new APSItem(projectId, folderId, entry.Key, entry.Value);
                if (item.Type.Contains(RevitCloudModelType))
                    item = new APSRevitCloudModel(projectId, folderId, entry.Key, entry.Value);

                results.Add(item);
            }

            DataManagement.APSError -= HandleResponseError;
            return results;
        }

        /// <summary>
        /// Finds a folder called folderName starting from startingFolderId, and searchOpt is handed
        /// to GetFolderByName. A null result or any error flag gives null, which
        /// GetOrCreateAPSFolder takes as the signal to create the folder.
        /// </summary>
        public static APSFolder GetAPSFolder(string hubId,
                                             string projectId,
                                             string startingFolderId,
                                             string folderName,
                                             SearchOption searchOpt = SearchOption.AllDirectories)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetAPSFolder)}");

            if (!_tokenHandler.IsTokenActive())
                _tokenHandler.RefreshToken();

            ResetResponseError();
            DataManagement.APSError += HandleResponseError;

            var dm = CreateDataManagementService();

            Folder folder = dm.GetFolderByName(TokenHandler.CurrentToken, hubId, projectId, startingFolderId, folderName, searchOpt);
            if (IsError() || folder == null)
            {
                DataManagement.APSError -= HandleResponseError;
                return null;
            }

            APSFolder folderResult = new APSFolder(hubId, projectId, folder);

            DataManagement.APSError -= HandleResponseError;
            return folderResult;
        }

        /// <summary>
        /// Fetches one folder by id and returns null when any error flag is set, including a
        /// missing token.
        /// </summary>
        public static APSFolder GetAPSFolder(string hubId, string projectId, string folderId)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetAPSFolder)}");


            if (!_tokenHandler.IsTokenActive())
                _tokenHandler.RefreshToken();

            ResetResponseError();
            DataManagement.APSError += HandleResponseError;

            var dm = CreateDataManagementService();

            Folder folder = dm.GetFolder(TokenHandler.CurrentToken, hubId, projectId, folderId);
            if (IsError())
            {
                DataManagement.APSError -= HandleResponseError;
                return null;
            }

            APSFolder folderResult = new APSFolder(hubId, projectId, folder);

            DataManagement.APSError -= HandleResponseError;
            return folderResult;

        }

        /// <summary>
        /// Returns null on any error flag. UploadItemAlongSideSolvedModel and CreateAPSFolder stop
        /// when it does, and GetOptionSetsFolders throws.
        /// </summary>
        public static APSProject GetAPSProject(string hubId, string projectId)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetAPSProject)}");

            if (!_tokenHandler.IsTokenActive())
                _tokenHandler.RefreshToken();

            ResetResponseError();
            DataManagement.APSError += HandleResponseError;

            var dm = CreateDataManagementService();
            var project = dm.GetProject(TokenHandler.CurrentToken, hubId, projectId);
            if (IsError())
            {
                DataManagement.APSError -= HandleResponseError;
                return null;
            }

            var result = new APSProject(hubId, project);
            DataManagement.APSError -= HandleResponseError;

            return result;
        }

        /// <summary>
        /// Follows the same sequence for a single hub. GetOptionSetsFolders turns a null result
        /// into an InvalidOperationException.
        /// </summary>
        public static APSHub GetAPSHub(string hubId)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetAPSHub)}");

            if (!_tokenHandler.IsTokenActive())
                _tokenHandler.RefreshToken();

            ResetResponseError();
            DataManagement.APSError += HandleResponseError;

            var dm = CreateDataManagementService();
            var hub = dm.GetHub(TokenHandler.CurrentToken, hubId);
            if (IsError())
            {
                DataManagement.APSError -= HandleResponseError;
                return null;
            }

            var result = new APSHub(hub);
            DataManagement.APSError -= HandleResponseError;

            return result;
        }

        /// <summary>
        /// Wraps each entry of hubs.Data in an APSHub. Returns null rather than an empty list when
        /// an error flag is set.
        /// </summary>
        public static List<APSHub> GetAPSHubs()
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetAPSHubs)}");

            if (!_tokenHandler.IsTokenActive())
                _tokenHandler.RefreshToken();

            ResetResponseError();
            DataManagement.APSError += HandleResponseError;

            var dm = CreateDataManagementService();
            var hubs = dm.GetHubs(TokenHandler.CurrentToken);
            if (IsError())
            {
                DataManagement.APSError -= HandleResponseError;
                return null;
            }

            var results = new List<APSHub>(hubs.Data
                                            .Select(hub => new APSHub(hub))
                                            .ToList());

            DataManagement.APSError -= HandleResponseError;

            return results;
        }

        /// <summary>
        /// Wraps each project in projects.Data together with hubId. Returns null when an error flag
        /// is set.
        /// </summary>
        public static List<APSProject> GetAPSProjects(string hubId)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetAPSProjects)}");

            if (!_tokenHandler.IsTokenActive())
                _tokenHandler.RefreshToken();

            ResetResponseError();
            DataManagement.APSError += HandleResponseError;

            var dm = CreateDataManagementService();
            Projects projects = dm.GetProjects(TokenHandler.CurrentToken, hubId);
            if (IsError())
            {
                DataManagement.APSError -= HandleResponseError;
                return null;
            }

            List<APSProject> results = new List<APSProject>(projects.Data
                                            .Select(project => new APSProject(hubId, project))
                                            .ToList());

            DataManagement.APSError -= HandleResponseError;
            return results;
        }

        /// <summary>
        /// Lists the project's top folders and wraps each one with hubId and projectId. Returns
        /// null when an error flag is set.
        /// </summary>
        public static List<APSFolder> GetProjectTopAPSFolders(string hubId, string projectId)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetProjectTopAPSFolders)}");

            if (!_tokenHandler.IsTokenActive())
                _tokenHandler.RefreshToken();

            ResetResponseError();
            DataManagement.APSError += HandleResponseError;

            var dm = CreateDataManagementService();
            TopFolders projectTopFolders = dm.GetProjectTopFolders(TokenHandler.CurrentToken, hubId, projectId);
            if (IsError())
            {
                DataManagement.APSError -= HandleResponseError;
                return null;
            }

            List<APSFolder> results = new List<APSFolder>(projectTopFolders.Data
                                        .Select(folder => new APSFolder(hubId, projectId, folder))
                                        .ToList());
            DataManagement.APSError -= HandleResponseError;
            return results;
        }

        /// <summary>
        /// The label depends only on whether OAuthHandler.User is set, not on the token that
        /// IsError checks.
        /// </summary>
        public static string GetAuthenticationButtonLabel()
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetAuthenticationButtonLabel)}");

            if (OAuthHandler.User == null)
                return "Login";
            else
                return "Logout";
        }

        /// <summary>
        /// Refreshes IsNotLoggedIn from the current token and reports whether any flag is set. A
        /// missing token alone counts as an error.
        /// </summary>
        public static bool IsError()
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(IsError)}");

            bool isError = false;

            // Recomputed on every check, so a token that has gone since the last request is
            // noticed even if no error event fired.
            if (TokenHandler.CurrentToken == null)
                IsNotLoggedIn = true;

            else
            {
                IsNotLoggedIn = false;
            }

            if (IsNotLoggedIn) isError = true;
            if (IsUnauthorized) isError = true;
            if (IsForbidden) isError = true;
            if (IsNotFound) isError = true;
            if (IsUnknownError) isError = true;
            if (IsConflict) isError = true;
            if (IsLocked) isError = true;
            if (IsApiDownOrUpgrade) isError = true;
            if (IsReachRateLimit) isError = true;
            if (IsApiTemporaryError) isError = true;
            if (IsInvalidInput) isError = true;

            return isError;
        }

        /// <summary>
        /// Picks one message by fixed priority: authentication first, then forbidden, conflict,
        /// locked, rate limit, API down, bad request, server error and unknown. HandleResponseError
        /// leaves at most one status flag set, so only IsNotLoggedIn can combine with another, and
        /// then the authentication message wins. IsNotLoggedIn is read as last stored, not
        /// recomputed here. Returns an empty string when no flag is set.
        /// </summary>
        public static string GetErrorMessage()
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetErrorMessage)}");

            string errMessage = "";
            

            // verify your authentication handler
            if (IsUnauthorized || IsNotLoggedIn)
                errMessage = "Verify Authentication and try again.";


            // The request was successfully validated but permission is not granted or the application has not been white-listed
            else if (IsForbidden)
                errMessage = "The request was successfully validated but permission is not granted or the application has not been white-listed. " +
                                "\r\nDo not try again unless you solve permissions first.";


            // In a conflict situation	
            else if (IsConflict)
                errMessage = "The server encountered a conflict while processing your request. " +
                                "\r\nThis typically occurs when there is a conflict with the current state of the resource, " +
                                "\r\nsuch as attempting to create a resource that already exists or updating a resource with outdated information.";


            // When an appropriate response whilst the client is already subscribed to the resource
            else if (IsLocked)
                errMessage = "The requested resource is currently locked and cannot be accessed or modified at this time. " +
                                "\r\nThis lock may be temporary, and the resource will become available for requests at a later time.";


            // When an API call is rate limited
            else if (IsReachRateLimit)
                errMessage = "The Autodesk Application Platform application’s rate limit for the resource has been exhausted. Please try again later.";


            // In case of the API being down or being upgraded
            else if (IsApiDownOrUpgrade)
                errMessage = "The Autodesk Application Platform API is down, or being upgraded.";


            // The request is malformed
            else if (IsInvalidInput)             
                errMessage = "The server could not process your request due to a bad or malformed request. " +
                                "\r\nThis typically occurs when the request contains invalid syntax, missing or incorrect parameters, " +
                                "\r\nor data that does not conform to the expected format.";


            // Internal error, the server encountered an unexpected condition that prevented it from fulfilling the request	
            else if (IsApiTemporaryError)
                errMessage = "This is usually a temporary error, for example in a high load situation " +
                                "\r\nor if an endpoint is temporarily having issues. Please try again later.";


            // Unknown
            else if (IsUnknownError)
                errMessage = "An unexpected error occurred while processing your request. " +
                                "\r\nPlease try again later or contact support for assistance.";


            return errMessage;
        }

        /// <summary>
        /// Shows nothing when GetErrorMessage is empty, so calling it after a successful request
        /// has no visible effect.
        /// </summary>
        public static void ShowErrorMessage()
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(ShowErrorMessage)}");

            string errMessage = GetErrorMessage();
            if (string.IsNullOrEmpty(errMessage)) return;

            _messageBoxService.Show(errMessage,
                    "GarbeRen",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning);
        }

        public static void ShowErrorWhenThereIsNoHubs()
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(ShowErrorWhenThereIsNoHubs)}");

            _messageBoxService.Show("No hub found for the provided criteria.",
                    "GarbeRen",
                    MessageBoxButton.OK,
                    MessageBoxImage.Warning);
        }

        /// <summary>
        /// Returns NotAvailableContent when no user is signed in. Otherwise it returns first name,
        /// last name and email, separated by a space and a dash.
        /// </summary>
        public static string GetUserInformation()
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetUserInformation)}");

            if (OAuthHandler.User == null)
                return NotAvailableContent;
            else
                return $"{OAuthHandler.User.FirstName} {OAuthHandler.User.LastName} - {OAuthHandler.User.EmailId}";
        }

        public static List<FileInfo> GetRevitModelFilesToUpload(DirectoryInfo diProj,
                                                                    bool includedSolvedCategory,
                                                                    List<OptSet> optSets)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetRevitModelFilesToUpload)}");

            // Collects every .rvt path at any depth below diProj. GetFilesToUpload then keeps only
            // files in the selected category folders and drops numbered backups.
            var files = _fileSystemProvider.Directory.GetFiles(diProj.FullName, "*.rvt", SearchOption.AllDirectories).ToList();
            var finalFiles = GetFilesToUpload(diProj, files.Select(path => new FileInfo(path)).ToList(), includedSolvedCategory, optSets);

            return finalFiles;
        }

        public static List<FileInfo> GetNonRevitModelFilesToUpload(DirectoryInfo diProj,
                                                                    bool includedSolvedCategory,
                                                                    List<OptSet> optSets = null, 
                                                                    bool includedXrayCategory = true)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetNonRevitModelFilesToUpload)}");

            // Lists every file below diProj and drops those whose extension is exactly ".rvt". The
            // test is case-sensitive, so a ".RVT" file stays in this list. includedXrayCategory
            // false leaves Xray files out.
            var files = _fileSystemProvider.Directory.GetFiles(diProj.FullName, "*.*", SearchOption.AllDirectories).ToList();
            var finalFiles = GetFilesToUpload(diProj, 
                                              files.Select(path => new FileInfo(path))
                                                   .Where(file => file.Extension != ".rvt")
                                                   .ToList(),
                                              includedSolvedCategory,
                                              optSets, 
                                              includedXrayCategory);

            return finalFiles;
        }

        /// <summary>
        /// Keeps a file when its folder lies directly under a project folder whose name equals
        /// diProj's name. Three folders qualify: the Solved category (only when
        /// includedSolvedCategory is true), an OptionSets subfolder whose name contains a selected
        /// code, and the Xray category when the file name contains a selected code. Projects are
        /// matched by name only, not by full path. With optSets null no code is selected, so only
        /// Solved files can pass. The backward loop returns kept files in reverse input order.
        /// </summary>
        private static List<FileInfo> GetFilesToUpload(DirectoryInfo diProj, 
                                                           List<FileInfo> files, 
                                                           bool includedSolvedCategory,
                                                           List<OptSet> optSets = null,
                                                           bool includedXrayCategory = true)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetFilesToUpload)}");

            // An empty input is returned as the same list instance.
            if (!files.Any())
                return files;

            var finalResults = new List<FileInfo>();
            var selectedOptSetCodes = new List<string>();

            // Only selected option sets contribute codes. Matching below is by substring, so a
            // code "A" also matches a folder or file name containing "AB".
            if (optSets != null)
                selectedOptSetCodes = optSets.Where(optSet => optSet.IsSelected).Select(optSet => optSet.Code).ToList();

            for (int i = files.Count - 1; i >= 0; i--)
            {
                var file = files[i];

                //ignore rvt backup file
                if (IsRevitBackupFile(file))
                    continue;

                // solvedFolder is the file's own directory whatever its name, and projFolder is
                // that directory's parent.
                var solvedFolder = file.Directory;
                var projFolder = solvedFolder.Parent;
                bool isSelectedSolvedFile = solvedFolder.Name == GarbeRenDefaults.SolvedCategory && 
                                                diProj.Name == projFolder.Name;
                bool isSelectedXrayFile = solvedFolder.Name == GarbeRenDefaults.OptionSetsXrayCategory &&
                                                diProj.Name == projFolder.Name;

                if (!includedXrayCategory)
                    isSelectedXrayFile = false;

                var isSelectedOptSetFile = false;

                // Option-set files sit one level deeper, so the grandparent is compared with
                // diProj, as in Proj/<OptionSets>/A/x.rvt with diProj named Proj.
                if (projFolder != null)
                    isSelectedOptSetFile = projFolder.Name == GarbeRenDefaults.OptionSetsCategory &&
                                                diProj.Name == projFolder.Parent.Name;


                // Both helpers answer "not selected", so each negation here keeps a file when some
                // selected code matches.
                if ((includedSolvedCategory && isSelectedSolvedFile) ||
                    (isSelectedOptSetFile && !IsParentFolderNotSelectedOptSet(file, selectedOptSetCodes)) ||
                    (isSelectedXrayFile && !IsFileNameNotSelectedOptSet(file, selectedOptSetCodes)))
                    finalResults.Add(file);
            }

            return finalResults;
        }

        /// <summary>
        /// True when the file's directory name contains none of the codes. An empty code list
        /// always gives true.
        /// </summary>
        private static bool IsParentFolderNotSelectedOptSet(FileInfo fiTmp, List<string> selOptSetCodes)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(IsParentFolderNotSelectedOptSet)}");

            var code = selOptSetCodes.Where(code => fiTmp.Directory.Name.Contains(code));
            if (!code.Any()) return true;
            else return false;
        }

        /// <summary>
        /// Same test as IsParentFolderNotSelectedOptSet, applied to the file name instead of its
        /// directory.
        /// </summary>
        private static bool IsFileNameNotSelectedOptSet(FileInfo fiTmp, List<string> selOptSetCodes)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(IsFileNameNotSelectedOptSet)}");

            var code = selOptSetCodes.Where(code => fiTmp.Name.Contains(code));
            if (!code.Any()) return true;
            else return false;
        }

        /// <summary>
        /// Matches names of the form stem.NNNN.rvt, the four-digit numbering Revit uses for
        /// backups. For "Model.0003.rvt", the text before the last dot is "Model.0003", its stem is
        /// "Model", and the Like pattern "Model.####.rvt" matches because each # stands for one
        /// digit. "Model.rvt", "Model.003.rvt" and "Model.0003.RVT" do not match, since
        /// CompareMethod.Binary makes the test case-sensitive.
        /// </summary>
        private static bool IsRevitBackupFile(FileInfo fiTmp)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(IsRevitBackupFile)}");

            int extensionIndex = fiTmp.Name.LastIndexOf(".");
            if (extensionIndex < 0) return false;

            var pattern = Path.GetFileNameWithoutExtension(fiTmp.Name.Remove(extensionIndex)) + ".";
            if (LikeOperator.LikeString(fiTmp.Name, pattern + @"####.rvt", CompareMethod.Binary)) return true;
            else return false;
        }

        /// <summary>
        /// Builds a two-level tree for the OptionSets category of the cloud folder saved in the
        /// document's settings XML. The tree holds the OptionSets folder, its direct subfolders,
        /// and inside each subfolder only the Revit cloud models. Returns an empty APSFolder when
        /// the saved project is not the document's project or no OptionSets folder lies directly
        /// under the saved folder. Missing settings, hub, project or folder throw
        /// InvalidOperationException instead.
        /// </summary>
        public static APSFolder GetOptionSetsFolders(Document _doc)
        {
            Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetOptionSetsFolders)}");

            APSFolder optSetFolder;

            // Add null check for GarbeRen XML path
            string lspecfile = GarbeRenDefaults.GetGarbeRenXML(_doc);
            if (string.IsNullOrEmpty(lspecfile))
                throw new InvalidOperationException("Unable to retrieve GarbeRen XML path. The document may not be properly configured for GarbeRen.");
            
            string selHubId = GarbeRenXml.GetAutodeskDocsSelHubSettings(lspecfile);
            string selProjectId = GarbeRenXml.GetAutodeskDocsSelProjectSettings(lspecfile);

            // Settings saved for another project yield an empty folder rather than an exception.
            if (selProjectId != _doc.GetProjectId())
                return new APSFolder();

            // Add null check for APS Hub
            APSHub selHub = GetAPSHub(selHubId);
            if (selHub == null)
                throw new InvalidOperationException("Unable to retrieve APS Hub. Please check your connection and permissions.");

            // The project id is read from the settings again and resolved under selHub.Id.
            APSProject selProject = GetAPSProject(selHub.Id, GarbeRenXml.GetAutodeskDocsSelProjectSettings(lspecfile));
            if (selProject == null)
                throw new InvalidOperationException("Unable to retrieve APS Project. Please check your connection and permissions.");
                
            APSFolder selFolder = GetAPSFolder(selHub.Id, selProject.Id, GarbeRenXml.GetAutodeskDocsSelFolderSettings(lspecfile));
            if (selFolder == null)
                throw new InvalidOperationException("Unable to retrieve APS Folder. Please check your connection and permissions.");

            // TopDirectoryOnly limits the search to direct children of the saved folder.
            optSetFolder = GetAPSFolder(selHub.Id, selProject.Id, selFolder.Id, GarbeRenDefaults.OptionSetsCategory, SearchOption.TopDirectoryOnly);
            if (optSetFolder != null)
            {
                // Each subfolder is attached before its items are fetched, and items are listed
                // once per subfolder, so the number of requests grows with the number of option
                // sets.
                var subFolders = GetAPSFolders(selHub.Id, selProject.Id, optSetFolder.Id);

                foreach (var subFolder in subFolders)
                {
                    optSetFolder.SubFoldersAndItems.Add(subFolder);

                    foreach (var item in GetAPSItems(selProject.Id, subFolder.Id))
                    {
                        // Only APSRevitCloudModel instances, which GetAPSItems creates for types
                        // containing RevitCloudModelType, are added. Other files in the subfolder
                        // are left out.
                        if (item is GarbeRen.Revit.AutoDesk_Platform_Services.Models.APSRevitCloudModel)
                        {
                            subFolder.SubFoldersAndItems.Add(item);
                        }
                    }
                }
            }
            else
            {
                optSetFolder = new APSFolder();
            }

            return optSetFolder;
        }
    }
}
