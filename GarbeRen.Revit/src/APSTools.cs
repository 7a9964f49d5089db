/*
 * Wraps the Autodesk Platform Services data management calls used by the Revit add-in to list,
 * create, upload, download and delete hubs, projects, folders and items. Most public calls follow
 * the same sequence: refresh the token when it is inactive, clear the shared status flags,
 * subscribe HandleResponseError to DataManagement.APSError for the call, and unsubscribe before
 * returning. The static flags are the shared state: HandleResponseError sets them from the HTTP
 * status, IsError reads them after a request, and GetErrorMessage turns them into text. Because
 * calls nest (UploadItem calls GetAPSItems, and both reset the flags), the flags describe only the
 * most recent request. The naming helpers add or read "-lsV<n>" suffixes to choose unique names
 * and to group versions for pruning. The file helpers pick the local Solved, Option Sets and X-ray
 * files that are uploaded to matching cloud folders.
 */
#pragma warning disable IDE0005     // Using directive is unnecessary

using Autodesk.Automation.Model;
using Autodesk.Forge.Model;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using GarbeRen.Common;
using GarbeRen.Common.Helpers;
using GarbeRen.Common.Models;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO.Abstractions;
using System.IO;
using System.Linq;
using System.Linq.Expressions;
using System.Net;
using System.Runtime.CompilerServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using static System.Net.WebRequestMethods;
using static GarbeRen.Revit.ExtApp;
using ApplicationServices = Autodesk.Revit.ApplicationServices;
using DB = Autodesk.Revit.DB;
using static GarbeRen.Common.GarbeRenDefaults;
using MessageBox = System.Windows.MessageBox;



namespace GarbeRen.Revit;


public static class APSTools
{
    /// <summary>
    /// Set by HandleResponseError and by IsError when TokenHandler.CurrentToken is null.
    /// ResetResponseError leaves it alone, because IsError recomputes it on every check.
    /// </summary>
    public static bool IsNotLogging;

    /// <summary>
    /// This flag and the ones below each match one HTTP status in HandleResponseError (401, 403,
    /// 404, 409, 423, 502, 429, 500, 400), plus IsUnknownError for any other status.
    /// ResetResponseError clears all of them together.
    /// </summary>
    public static bool IsUnauthorized;

    public static bool IsForbidden;

    public static bool IsNotFound;

    public static bool IsUnknownError;

    public static bool IsConflict;

    public static bool IsLocked;


    /// <summary>
    /// True only for 502 Bad Gateway. GetErrorMessage reports it as the API being down or upgraded.
    /// </summary>
    public static bool IsApiDownOrUpgrade;

    /// <summary>
    /// True only for 429 Too Many Requests.
    /// </summary>
    public static bool IsReachRateLimit;

    /// <summary>
    /// True only for 500 Internal Server Error.
    /// </summary>
    public static bool IsApiTemporaryError;

    /// <summary>
    /// True only for 400 Bad Request.
    /// </summary>
    public static bool IsInvalidInput;


    /// <summary>
    /// Static, so it is shared by every caller in the process. Queue order is first in, first out.
    /// </summary>
    public static Queue<SolveRevitItem> CloudModelUploadList = new Queue<SolveRevitItem>();


    /// <summary>
    /// When this is left null, CreateDataManagementService builds a new DataManagement for each
    /// call. Assigning an instance here makes every call in this class use that instance instead.
    /// </summary>
    public static AutoDesk_Platform_Services.DataManagement? dataManagementService = null;

    /// <summary>
    /// Every public request first asks this handler whether the token is active and refreshes it if
    /// not. The token itself is then read from the static TokenHandler.CurrentToken.
    /// </summary>
    public static AutoDesk_Platform_Services.TokenHandler _tokenHandler = new AutoDesk_Platform_Services.TokenHandler(null);

    /// <summary>
    /// Only the two directory listings in GetRevitModelFilesToUpload and
    /// GetNonRevitModelFilesToUpload go through this abstraction. The FileInfo objects built from
    /// the listed paths come from System.IO directly.
    /// </summary>
    public static IFileSystem _fileSystemProvider = new System.IO.Abstractions.FileSystem();

    /// <summary>
    /// Used by ShowErrorMessage and ShowErrorWhenThereIsNoHubs. The upload summary in
    /// UploadItemAlongSideSolvedModel calls MessageBox.Show directly instead.
    /// </summary>
    public static IMessageBoxService _messageBoxService = new MessageBoxService();


    public const string MainFolder = "Project Files";


    public const string NotAvailableContent = "N/A";

    /// <summary>
    /// Substring of an item's Type that marks a Revit cloud model. GetAPSItems wraps such items as
    /// APSRevitCloudModel, and UploadItem does not add a version to them.
    /// </summary>
    public const string RevitCloudModelType = "C4RModel";

    /// <summary>
    /// Placed between a hyphen and a number to mark a version in a name. For example, "Tower"
    /// becomes "Tower-lsV2" for version 2.
    /// </summary>
    public const string versionMark = "lsV";


    /// <summary>
    /// Returns the injected dataManagementService when it is set; otherwise returns a fresh
    /// DataManagement built with two null arguments.
    /// </summary>
    private static DataManagement CreateDataManagementService()
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(CreateDataManagementService)}");
        if (dataManagementService == null)
            return new DataManagement(null, null);
        else
            return dataManagementService;
    }

    /// <summary>
    /// Handler for DataManagement.APSError, attached only while a request in this class is running.
    /// It turns the event's status code into the static flags that IsError and GetErrorMessage read
    /// afterwards.
    /// </summary>
    public static void HandleResponseError(object? sender, AutoDesk_Platform_Services.APSErrorEventArgs e)
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(HandleResponseError)}");

        // Each event overwrites every flag, so only the latest error is kept. A status code of 0,
        // which means the error carried no HTTP status, or any status not named below counts as unknown.
        IsUnknownError = e.StatusCode is not (HttpStatusCode.Unauthorized or HttpStatusCode.Forbidden or HttpStatusCode.NotFound or HttpStatusCode.Conflict or HttpStatusCode.Locked or HttpStatusCode.TooManyRequests or HttpStatusCode.InternalServerError or HttpStatusCode.BadGateway or HttpStatusCode.BadRequest);
        IsUnauthorized = e.StatusCode == HttpStatusCode.Unauthorized;
        IsForbidden = e.StatusCode == HttpStatusCode.Forbidden;
        IsNotFound = e.StatusCode == HttpStatusCode.NotFound;
        IsConflict = e.StatusCode == HttpStatusCode.Conflict;
        IsLocked = e.StatusCode == HttpStatusCode.Locked;

        IsReachRateLimit = e.StatusCode == HttpStatusCode.TooManyRequests;
        IsApiTemporaryError = e.StatusCode == HttpStatusCode.InternalServerError;
        IsApiDownOrUpgrade = e.StatusCode == HttpStatusCode.BadGateway;
        IsInvalidInput = e.StatusCode == HttpStatusCode.BadRequest;

        // Login state is taken from whether a token exists, not from the status code. A 401 with a
        // token present therefore leaves IsNotLogging false.
        if (TokenHandler.CurrentToken == null)
        {
            IsNotLogging = true;
        }
        else
        {
            IsNotLogging = false;
        }
    }

    /// <summary>
    /// Called at the start of each request so that flags from an earlier request do not count as a
    /// new failure. IsNotLogging is not cleared here because IsError recomputes it.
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
    /// Finds the item in the folder whose name exactly matches the file name of filePath, gets a
    /// signed download URL for its storage, and saves the file locally. Returns false at the first
    /// step that yields nothing, including when no matching item exists.
    /// </summary>
    public static bool DownloadItem(string projectId, string folderId, string filePath, string fileName = "", string destFilePath = "")
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(DownloadItem)}");

        // flag starts true, so each early "return !flag" returns false.
        bool flag = true;
        if (!_tokenHandler.IsTokenActive()) { _tokenHandler.RefreshToken(); }
        ResetResponseError();
        DataManagement.APSError += HandleResponseError;

        string fn = Path.GetFileName(filePath);
        // Name comparison is exact and case-sensitive. If several items share the name, only the
        // first one is used.
        List<APSItem> itmList = GetAPSItems(projectId, folderId).Where((APSItem item) => item.Name == fn).ToList();

        if (!itmList.Any())
        {
            DataManagement.APSError -= HandleResponseError;
            return !flag;
        }
        var itm = itmList.FirstOrDefault();
        // Keeps only the text after the last path separator of the storage id. A null or empty
        // StorageId gives null or empty here and ends the call with false.
        var stID = Path.GetFileName(itm.StorageId);

        if (string.IsNullOrEmpty(stID))
        {
            DataManagement.APSError -= HandleResponseError;
            return !flag;
        }

        // Only the storage id part goes to GetSignedS3URLForDownload; the project and folder are
        // not needed past this point.
        var dataManagement = CreateDataManagementService();
        var url = dataManagement.GetSignedS3URLForDownload(TokenHandler.CurrentToken, stID);

        if (string.IsNullOrEmpty(url))
        {
            DataManagement.APSError -= HandleResponseError;
            return !flag;
        }
        // Output name and folder. For filePath "C:\P\Solved\A.rvt", fileName "B.rvt" and an empty
        // destFilePath, the file is saved as C:\P\Solved\B.rvt. A destFilePath that does not exist
        // on disk is ignored in the same way as an empty one.
        var dfn = Path.GetFileName(filePath);
        if (!string.IsNullOrEmpty(fileName)) { dfn = fileName; }
        var dfp = Path.GetDirectoryName(filePath);
        if (!string.IsNullOrEmpty(destFilePath) && Directory.Exists(destFilePath)) { dfp = destFilePath; }

        bool result = dataManagement.DownloadFile(url, dfp, dfn);
        if (!result)
        {
            DataManagement.APSError -= HandleResponseError;
            return !flag;
        }
        flag = result;
        DataManagement.APSError -= HandleResponseError;
        return flag;
    }

    /// <summary>
    /// Sends a local file to a project folder. It reserves storage for the file name, gets a signed
    /// S3 upload URL, uploads the bytes, completes the upload, and then records it either as the
    /// first version of a new item or as a new version of the item that already has that name.
    /// Returns false at the first step that fails.
    /// </summary>
    public static bool UploadItem(string projectId, string folderId, string filePath, bool isBim360 = true)
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(UploadItem)}");

        bool flag = true;
        if (!_tokenHandler.IsTokenActive()) { _tokenHandler.RefreshToken(); }
        ResetResponseError();
        // subscribe to any generated errors
        DataManagement.APSError += HandleResponseError;

        string fn = Path.GetFileName(filePath);
        List<APSItem> itmList = GetAPSItems(projectId, folderId).Where((APSItem item) => item.Name == fn).ToList();

        // Checked before the upload, so the decision between first version and new version is
        // based on the folder contents at the start of the call.
        bool flag2 = itmList.Any();

        var dataManagement = CreateDataManagementService();
        var objectKey = dataManagement.GetObjectKey(TokenHandler.CurrentToken, projectId, folderId, fn);
        if (string.IsNullOrEmpty(objectKey))
        {
            DataManagement.APSError -= HandleResponseError;
            return !flag;
        }
        var s3Url = dataManagement.GetSignedS3URL(TokenHandler.CurrentToken, objectKey);
        // A null result or an empty URL list ends the call. Only the first URL is used, and
        // UploadKey from the same response is needed later by CompleteUpload.
        if (s3Url == null || !s3Url.Urls.Any())
        {
            DataManagement.APSError -= HandleResponseError;
            return !flag;
        }

        bool result = dataManagement.UploadFile(filePath, s3Url.Urls.FirstOrDefault());
        if (!result)
        {
            DataManagement.APSError -= HandleResponseError;
            return !flag;
        }

        // CompleteUpload returns the storage object id that the version calls attach to the item.
        var ossObjectId = dataManagement.CompleteUpload(TokenHandler.CurrentToken, objectKey, s3Url.UploadKey);
        if (string.IsNullOrEmpty(ossObjectId))
        {
            DataManagement.APSError -= HandleResponseError;
            return !flag;
        }

        // For an existing item, a version is added only when it has an Id and is not a cloud
        // model. Otherwise result keeps the UploadFile value, so the call returns true with the
        // bytes stored but no new version.
        if (!flag2)
        {
            result = dataManagement.CreateFirstVersion(TokenHandler.CurrentToken, projectId, folderId, ossObjectId, fn, isBim360);
        }
        else
        {
            var itm = itmList.FirstOrDefault();
            var isCM = itm.Type.Contains(RevitCloudModelType);
            if (!string.IsNullOrEmpty(itm.Id) && !isCM)
            {
                result = dataManagement.UpdateVersion(TokenHandler.CurrentToken, projectId, itm.Id, ossObjectId, fn, isBim360);
            }
        }
        flag = result;
        DataManagement.APSError -= HandleResponseError; // unsubscribe after use
        return flag;
    }

    /// <summary>
    /// Uploads each file to the cloud folder matching its local category folder, working from the
    /// last file to the first. Each handled file is removed from the caller's list. Files whose
    /// target folder cannot be resolved are skipped before removal, so they remain in the list.
    /// Failures are written to the solve history when showProgress is false, and shown in one
    /// message box when it is true.
    /// </summary>
    public static void UploadItemAlongSideSolvedModel(string hubId, string projectId, string startingFolderId, Autodesk.Revit.UI.UIApplication app, List<FileInfo> files, string lspecfile, bool showProgress = false)
    {
        var flag = true;
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(UploadItemAlongSideSolvedModel)}");
        // Starts as the current progress window. When progress is shown, that window is closed and
        // replaced by an upload window whose total is files.Count.
        var prog = thisApp.SolveMultipleProjectsProgress;
        // Copy of showProgress. It chooses how failures are reported: false writes to the solve
        // history, true collects the file for the summary box.
        var flag2 = showProgress;
        var filesFailedToUpload = new List<FileInfo>();
        if (showProgress)
        {
            prog?.Close();
            thisApp.ShowUploadingProgress(app, files.Count);  // set total value
            prog = thisApp.SolveMultipleProjectsProgress;
            prog.Message = $"Uploading Other File Types";
        }

        var ap = GetAPSProject(hubId, projectId);
        // Returns before the loop if the project cannot be read, so the list is left unchanged and
        // no failure is recorded.
        if (ap is null) return;
        // The lowercased project type decides the isBim360 argument passed to every UploadItem
        // call.
        var isBIM360 = ap.Type.ToLower().Contains("bim360");
        // upload the files from bottom to top to avoid directory move problem
        for (int i = files.Count - 1; i >= 0; i--)
        {
            var fi = files[i];
            // TopDirectoryOnly makes the category folders be found or created directly under
            // startingFolderId rather than anywhere below it.
            var targetFolderId = GetTargetSolvedFolderId(fi, hubId, projectId, startingFolderId, SearchOption.TopDirectoryOnly);
            if (string.IsNullOrEmpty(targetFolderId)) { continue; }
            var result = UploadItem(projectId, targetFolderId, fi.FullName, isBIM360);
            if (!result)
            {
                if (!flag2)
                {
                    // solve info for unsolve data for upload archived/xray/solved files
                    thisApp.sl = new SolveLog(SolveRequest.None);
                    // Each failed file replaces thisApp.sl with a new log built for
                    // SolveRequest.None, so the history entry describes only this file.
                    var sl = thisApp.sl;
                    sl.Failed = true;
                    sl.ProjectFileName = Path.GetFileNameWithoutExtension(fi.Name);
                    sl.SolvedFilePath = fi.FullName;
                    sl.User = Environment.UserName;
                    // GetErrorMessage reads the flags left by the last request inside UploadItem.
                    // The failure message is added only when one of them gives text; the log is
                    // marked Failed either way.
                    if(!string.IsNullOrEmpty(GetErrorMessage())) thisApp.sl.GarbeRenFailureMessages.Add(new GarbeRen.Common.Models.FailureMessage("An error occurred while uploading files.", $"Error uploading file: {GetErrorMessage()}"));
                    var folderInfo = new FileInfo(lspecfile).Directory;
                    // The history file is SolveHistory.xml in the directory that contains
                    // lspecfile.
                    sl.UpdateSolveHistory($"{folderInfo!.FullName}\\SolveHistory.xml");
                }
                else
                {
                    // flag stays true in this method and flag2 is true in this branch, so every
                    // failed file is collected for the summary.
                    if (flag2 == flag) { filesFailedToUpload.Add(fi); }
                }
            }
            // Removing at index i is safe in this backward loop because it does not shift the
            // indexes still to be visited.
            files.RemoveAt(i);

            if (showProgress)
            {
                // Marks the window as busy, updates the elapsed time since the window's start,
                // advances the bar by one file and refreshes the display.
                prog!.IsSolving = true;
                DateTime dte = DateTime.Now;
                try
                {
                    TimeSpan span = dte.Subtract(prog!.StartTime);
                    prog!.ElapsedTime = span;
                }
                catch (NullReferenceException ex)
                {
                    // SetProjectError followed by ClearProjectError records and then clears the
                    // Visual Basic error state, so a missing StartTime is swallowed and the
                    // progress update continues.
                    ProjectData.SetProjectError(ex);
                    ProjectData.ClearProjectError();
                }
                prog!.CurrentValue++; // increment progress bar
                prog!.WakeUp();
            }
        }
        if (showProgress) { prog!.IsSolving = false; }
        // The summary box appears only in progress mode and only when at least one upload failed.
        if (flag2 && filesFailedToUpload.Any())
        {
            StringBuilder stringBuilder = new StringBuilder();
            stringBuilder.AppendLine("The following files have failed to upload:");
            filesFailedToUpload.ForEach(fi => stringBuilder.AppendLine($"- File Info: {fi.FullName}"));
            MessageBox.Show(stringBuilder.ToString(), "An error occurred while uploading files", MessageBoxButton.OK, MessageBoxImage.Exclamation);
        }
    }

    /// <summary>
    /// Picks a name that does not clash with the existing folder names under startingFolderId and
    /// returns that folder, creating it if needed. For example, "Job" with an existing "Job" folder
    /// yields a "Job-lsV1" folder.
    /// </summary>
    public static APSFolder? CreateAPSJobFolder(string hubId, string projectId, string startingFolderId, string jobName)
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(CreateAPSJobFolder)}");

        var jobNameTmp = GetUniqueFolderName(hubId, projectId, startingFolderId, jobName);
        var jobFolder = GetOrCreateAPSFolder(hubId, projectId, startingFolderId, jobNameTmp);
        return jobFolder;
    }

    /// <summary>
    /// Returns baseName unless some existing name contains it, compared case-insensitively. In that
    /// case it returns "&lt;baseName&gt;-lsV&lt;max+1&gt;", where max is the highest number found
    /// after "&lt;baseName&gt;-lsV" in the existing names. If no such number exists, it returns
    /// "&lt;baseName&gt;-lsV1" when an exact match exists and baseName otherwise. A null list
    /// returns baseName.
    /// </summary>
    private static string GetUniqueName<T>(IEnumerable<T> items, string baseName, Func<T, string> nameExtractor)
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetUniqueName)}");

        int num = 1;
        string result = baseName;

        if (items != null && items.Any((T item) => nameExtractor(item).ToLower().Contains(baseName.ToLower())))
        {
            // Create a regex to extract numeric suffixes for file names matching the base name.
            Regex regex = new Regex($"{Regex.Escape(baseName)}-{versionMark}(\\d+)");

            // Select items that match the regex pattern, extract their introduced numeric suffixes, and find the maximum value to generate a unique version name.
            var matches = items.Where((T item) => regex.IsMatch(nameExtractor(item)))
             .Select((T item) => regex.Match(nameExtractor(item))).ToList();
            // Equality here ignores case, but the regex above is case-sensitive and unanchored. A
            // name such as "OldJob-lsV7x" therefore still contributes 7.
            var hasExact = items.Any((T item) => nameExtractor(item).Equals(baseName, StringComparison.OrdinalIgnoreCase));

            if (matches.Any()) {
                // For names "Job", "Job-lsV1" and "Job-lsV4", the numbers are 1 and 4, so num
                // becomes 5 and the result is "Job-lsV5". A digit run too long for int makes
                // int.Parse throw OverflowException.
                var numbers = matches
                    .Select(match => int.Parse(match.Groups[1].Value))
                    .ToList();
                num = numbers.Max() + 1; }
            else {
                // Names like "Jobs" contain "Job" but carry no version, so without an exact "Job"
                // the base name is still free.
                if(hasExact) { return $"{baseName}-{versionMark}1"; }
                else { return baseName; }
            }
            result = $"{baseName}-{versionMark}{num}";
        }

        return result;
    }

    private static string GetUniqueFolderName(string hubId, string projectId, string folderId, string baseName) 
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetUniqueFolderName)}");

        // GetAPSFolders returns null on an error. GetUniqueName then returns baseName unchanged.
        List<APSFolder>? folders = GetAPSFolders(hubId, projectId, folderId);

        return GetUniqueName(folders, baseName, (APSFolder folder) => folder.Name);
    }

    public static string GetUniqueCloudModelName(string projectId, string folderId, string baseName)
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetUniqueCloudModelName)}");

        // Only items whose extension is exactly ".rvt" (case-sensitive) are compared, and only by
        // their names without extension. On an error GetAPSItems yields an empty list, so baseName
        // comes back unchanged.
        List<APSItem>? items = GetAPSItems(projectId, folderId).Where((APSItem item) => Path.GetExtension(item.Name) == ".rvt").ToList();

        return GetUniqueName(items, baseName, (APSItem item) => item.NameWithoutExtension);
    }

    /// <summary>
    /// Maps a local file to the cloud folder for its category, finding or creating that folder
    /// under startingFolderId. A Solved or X-ray file goes into the folder named after its
    /// category. An Option Sets file goes into a subfolder of the Option Sets folder named after
    /// the file's own directory. Returns "" when the file is in no category folder or a folder
    /// cannot be found or created.
    /// </summary>
    public static string GetTargetSolvedFolderId(FileInfo fi, string hubId, string projectId, string startingFolderId, SearchOption searchOpt = SearchOption.AllDirectories)
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetTargetSolvedFolderId)}");

        var folderId = "";
        var folderName = GetSolvedFolderOfFile(fi);

        if (string.IsNullOrEmpty(folderName)) { return ""; }

        // For example, "...\<OptionSetsCategory>\OS-01\A.rvt" leads to the Option Sets folder and
        // then to its "OS-01" subfolder.
        if (folderName == SolvedCategory)
        {
            APSFolder solvedFolder = GetOrCreateAPSFolder(hubId, projectId, startingFolderId, folderName, searchOpt);
            if (solvedFolder != null) { folderId = solvedFolder.Id; }
        }
        else if (folderName == OptionSetsCategory)
        {
            var optionSetsFolder = GetOrCreateAPSFolder(hubId, projectId, startingFolderId, folderName, searchOpt);
            if (optionSetsFolder is null) { return ""; }
            // The subfolder is looked up or created under the Option Sets folder's Id, not under
            // startingFolderId.
            APSFolder osFolder = GetOrCreateAPSFolder(hubId, projectId, optionSetsFolder.Id, fi.Directory!.Name, searchOpt);
            if (osFolder != null) { folderId = osFolder.Id; }
        }
        else if (folderName == OptionSetsXrayCategory)
        {
            APSFolder xFolder = GetOrCreateAPSFolder(hubId, projectId, startingFolderId, folderName, searchOpt);
            if (xFolder != null) { folderId = xFolder.Id; }
        }

        return folderId;
    }

    /// <summary>
    /// GetAPSFolder returns null both when the folder is missing and when the lookup fails, and
    /// either case leads to a create attempt. CreateAPSFolder in turn returns null on error.
    /// </summary>
    private static APSFolder? GetOrCreateAPSFolder(string hubId, string projectId, string startingFolderId, string folderName, SearchOption searchOpt = SearchOption.AllDirectories)
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetOrCreateAPSFolder)}");

        APSFolder? apsFolder = GetAPSFolder(hubId, projectId, startingFolderId, folderName, searchOpt);
        if (apsFolder == null)
            apsFolder = CreateAPSFolder(hubId, projectId, startingFolderId, folderName);
        return apsFolder;
    }

    /// <summary>
    /// The checks run in order: the parent folder named Solved, then the grandparent named Option
    /// Sets, then the parent named X-ray. A file directly inside a Solved folder is therefore
    /// classed as Solved even if that folder sits under Option Sets.
    /// </summary>
    private static string GetSolvedFolderOfFile(FileInfo fi)
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetSolvedFolderOfFile)}");

        var parentDir = fi.Directory;
        if (parentDir!.Name == SolvedCategory)
            return SolvedCategory;
        else if (fi.Directory.Parent.Name == OptionSetsCategory)
            return OptionSetsCategory;
        else if (parentDir!.Name == OptionSetsXrayCategory)
            return OptionSetsXrayCategory;
        return "";
    }

    /// <summary>
    /// Keeps the newest versionsToKeep items of each versioned file in the folder and deletes the
    /// older ones. Returns false if any deletion fails, but the other deletions still happen.
    /// </summary>
    public static bool RemoveExcessAPSItems(string lspecfile, APSFolder selFolder, int versionsToKeep)
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(RemoveExcessAPSItems)}");

        var flag = true;
        var flag2 = true;
        if (!_tokenHandler.IsTokenActive()) { _tokenHandler.RefreshToken(); }
        ResetResponseError();
        // subscribe to any generated errors
        DataManagement.APSError += HandleResponseError;

        var itemList = GetAPSItems(selFolder.ProjectId, selFolder.Id);

        // GetSortKeyForVersion reads the number after the last versionMark, so within each group
        // lower versions come first and the base name without a mark counts as version 0.
        var itemSorted = itemList.OrderBy(item => GetSortKeyForVersion(item.NameWithoutExtension)).ToList();

        // Group items that correspond to the same file
        var itemGroups = GetItemGroups(itemSorted);

        var itemToRemoveList = new List<APSItem>();
        foreach (var key in itemGroups.Keys)
        {
            // For group "A.rvt", "A-lsV1.rvt", "A-lsV2.rvt", "A-lsV3.rvt" with versionsToKeep 2,
            // Take(2) removes "A.rvt" and "A-lsV1.rvt". A value of 0 removes every item in the
            // group, and a negative value also removes them all, because Take then asks for more
            // items than exist.
            if (itemGroups[key].Count <= versionsToKeep) { continue; }
            var itemsToRemove = itemGroups[key].Take(itemGroups[key].Count - versionsToKeep)
                .Select(item => item).ToList();
            itemToRemoveList.AddRange(itemsToRemove);
        }

        // attempt to remove the versions
        var failedItemsToRemove = itemToRemoveList.Where((APSItem item) => !DeleteAPSItem(item.ProjectId, item.Id)).ToList();
        if (failedItemsToRemove.Any()) { flag2 = false; }

        DataManagement.APSError -= HandleResponseError; // unsubscribe after use
        flag = flag2;
        return flag;
    }

    /// <summary>
    /// Splits on "-" and, when the last part is numeric and fits in an int, separates it as the
    /// version. The version is negated so an ascending sort puts higher numbers first. "Plan-12"
    /// gives ("Plan", -12), "Plan" gives ("Plan", 0), and "A-1.5" gives ("A-1.5", 0) because
    /// int.TryParse rejects "1.5".
    /// </summary>
    public static Tuple<string, int> GetSortKey(string item)
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetSortKey)}");

        int intVersion = 0;

        var strArr = item.Split('-');
        var itemBase = item;
        if (Versioned.IsNumeric(strArr.Last()) && int.TryParse(strArr.Last(), out int parsedVersion)) {
            itemBase = string.Join("-", strArr.Take(strArr.Length - 1));
            // A lone number such as "12" has no hyphen, so the base becomes "" and the version is
            // set to int.MinValue before negation.
            intVersion = strArr.Length > 1 ? parsedVersion : int.MinValue;
        }
       
        var tuple = new Tuple<string, int>(itemBase, 0 - intVersion);

        return tuple;
    }

    /// <summary>
    /// Returns the number after the last "lsV" in the name, or 0 when none parses. "A-lsV3" gives 3
    /// and "A" gives 0, so an unversioned name sorts before its versions.
    /// </summary>
    public static int GetSortKeyForVersion(string item)
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetSortKeyForVersion)}");

        int intVersion = 0;

        var strArr = item.Split(new string[] { versionMark }, StringSplitOptions.None);

        // A name with no "lsV" that is itself numeric, such as "123", splits into one part and
        // gets int.MinValue, so it sorts before everything else.
        if (Versioned.IsNumeric(strArr.Last()) && int.TryParse(strArr.Last(), out int parsedVersion)) intVersion = strArr.Length > 1 ? parsedVersion : int.MinValue;

        return intVersion;
    }

    /// <summary>
    /// Groups items by GetBaseName of the full name, using default case-sensitive keys that include
    /// the extension. Items keep their input order inside each group, so a sorted input gives
    /// sorted groups.
    /// </summary>
    public static Dictionary<string, List<APSItem>> GetItemGroups(List<APSItem> items)
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetItemGroups)}");

        var itemGroups = new Dictionary<string, List<APSItem>>();

        foreach (APSItem item in items)
        {
            var baseName = GetBaseName(item.Name);
            if (!itemGroups.ContainsKey(baseName)) itemGroups[baseName] = new List<APSItem>();
            itemGroups[baseName].Add(item);
        }

        return itemGroups;
    }

    /// <summary>
    /// Removes a trailing "-lsV&lt;digits&gt;" before the extension. "A-lsV2.rvt" gives "A.rvt",
    /// while "A-lsV2b.rvt" and "-lsV1.rvt" are returned unchanged.
    /// </summary>
    private static string GetBaseName(string text)
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetBaseName)}");

        var name = Path.GetFileNameWithoutExtension(text);
        var suffix = GetLastHyphenAndSuffix(name);
        if (string.IsNullOrEmpty(suffix)) return text; // no suffix
        if (IsHyphenNumberPattern(suffix)) // ends with "lsV#"
            return TrimLastHyphenAndSuffix(name)+Path.GetExtension(text);

        return text;
    }

    private static string GetLastHyphenAndSuffix(string text)
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetLastHyphenAndSuffix)}");

        // A match at index 0 is rejected, so a name that starts with "-lsV" has no suffix and
        // keeps its whole text.
        int lastIndexOfHyphen = text.LastIndexOf($"-{versionMark}");
        if (lastIndexOfHyphen >= 0 && lastIndexOfHyphen != 0) { return text[lastIndexOfHyphen..]; }
        return "";
    }

    private static string TrimLastHyphenAndSuffix(string text)
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(TrimLastHyphenAndSuffix)}");

        int lastIndexOfHyphen = text.LastIndexOf($"-{versionMark}");
        if (lastIndexOfHyphen >= 0 && lastIndexOfHyphen != 0) { return text[..lastIndexOfHyphen]; }
        return text;
    }

    private static bool IsHyphenNumberPattern(string text)
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(IsHyphenNumberPattern)}");

        // Anchored on both ends, so the suffix must be exactly "-lsV" followed only by digits.
        var pattern = $@"^(-){versionMark}(\d+)$";
        var match = Regex.Match(text, pattern);
        if (match.Success) return true;
        return false;
    }

    /// <summary>
    /// Deletes one item and returns DeleteItem's result. The flags it leaves behind describe this
    /// deletion only.
    /// </summary>
    public static bool DeleteAPSItem(string? projectId, string? itemId)
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(DeleteAPSItem)}");

        var flag = true;
        if (!_tokenHandler.IsTokenActive()) { _tokenHandler.RefreshToken(); }
        ResetResponseError();
        // subscribe to any generated errors
        DataManagement.APSError += HandleResponseError;

        var dataManagement = CreateDataManagementService();
        flag = dataManagement.DeleteItem(TokenHandler.CurrentToken, projectId, itemId);

        DataManagement.APSError -= HandleResponseError; // unsubscribe after use
        return flag;
    }

    /// <summary>
    /// Reads the project first because CreateFolder needs its Id and Type. That nested call resets
    /// the flags and adds its own handler, and the only failure check after CreateFolder is
    /// IsError.
    /// </summary>
    public static APSFolder? CreateAPSFolder(string hubId, string projectId, string? folderParentId, string newFolderName)
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(CreateAPSFolder)}");

        if (!_tokenHandler.IsTokenActive()) { _tokenHandler.RefreshToken(); }
        ResetResponseError();
        // subscribe to any generated errors
        DataManagement.APSError += HandleResponseError;

        APSProject? project = GetAPSProject(hubId, projectId);
        if (project == null)
        {
            DataManagement.APSError -= HandleResponseError; // unsubscribe after use
            return null;
        }

        DataManagement dataManagement = CreateDataManagementService();
        Folder? result = dataManagement.CreateFolder(TokenHandler.CurrentToken, hubId, project.Id, project.Type, folderParentId, newFolderName);
        if (IsError())
        {
            DataManagement.APSError -= HandleResponseError; // unsubscribe after use
            return null;
        }

        APSFolder? apsFolder = new APSFolder(hubId, projectId, result);
        DataManagement.APSError -= HandleResponseError; // unsubscribe after use
        return apsFolder;
    }

    /// <summary>
    /// Lists the subfolders of folderId. Returns null on an error or a null response, so callers
    /// must handle null separately from an empty list.
    /// </summary>
    public static List<APSFolder>? GetAPSFolders(string hubId, string projectId, string folderId)
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetAPSFolders)}");

        if (!_tokenHandler.IsTokenActive()) { _tokenHandler.RefreshToken(); }
        ResetResponseError();
        // subscribe to any generated errors
        DataManagement.APSError += HandleResponseError;

        DataManagement dataManagement = CreateDataManagementService();
        TopFolders? result = dataManagement.GetSubFolders(TokenHandler.CurrentToken, projectId, folderId);
        if (IsError() || result == null)
        {
            DataManagement.APSError -= HandleResponseError; // unsubscribe after use
            return null;
        }

        List<APSFolder>? folders = new List<APSFolder>(result.Data.Select((Folder folder) => new APSFolder(hubId, projectId, folder)).ToList());
        DataManagement.APSError -= HandleResponseError; // unsubscribe after use
        return folders;
    }

    /// <summary>
    /// Unlike the other getters, this returns an empty list rather than null on an error; both
    /// return paths give a list. Callers such as DownloadItem and UploadItem can therefore call
    /// Where on it directly.
    /// </summary>
    public static List<APSItem>? GetAPSItems(string projectId, string? folderId)
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetAPSItems)}");

        if (!_tokenHandler.IsTokenActive()) { _tokenHandler.RefreshToken(); }
        ResetResponseError();
        // subscribe to any generated errors
        DataManagement.APSError += HandleResponseError;

        List<APSItem> items = new List<APSItem>();
        DataManagement dataManagement = CreateDataManagementService();
        Dictionary<string, List<DynamicDictionary>>? results = dataManagement.GetItemsInFolder(TokenHandler.CurrentToken, projectId, folderId);
        if (IsError())
        {
            DataManagement.APSError -= HandleResponseError; // unsubscribe after use
            return items;
        }

        foreach (var res in results)
        {
            // Each dictionary key becomes one item. Items whose Type contains the cloud model
            // marker are rebuilt as APSRevitCloudModel so callers can test them by type.
            APSItem? item = new APSItem(projectId, folderId, res.Key, res.Value);
            if (item.Type.Contains(RevitCloudModelType)) { item = new APSRevitCloudModel(projectId, folderId, res.Key, res.Value); }
            items.Add(item);
        }

        DataManagement.APSError -= HandleResponseError;
        return items;
    }

    /// <summary>
    /// Searches for a folder by name starting from startingFolderId, with searchOpt passed through
    /// to GetFolderByName. Returns null on an error or when nothing is found.
    /// </summary>
    public static APSFolder? GetAPSFolder(string hubId, string projectId, string startingFolderId, string folderName, SearchOption searchOpt = SearchOption.AllDirectories)
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetAPSFolder)}");

        if (!_tokenHandler.IsTokenActive()) { _tokenHandler.RefreshToken(); }
        ResetResponseError();
        // subscribe to any generated errors
        DataManagement.APSError += HandleResponseError;

        DataManagement dataManagement = CreateDataManagementService();
        Folder? result = dataManagement.GetFolderByName(TokenHandler.CurrentToken, hubId, projectId, startingFolderId, folderName, searchOpt);
        if (IsError() || result == null)
        {
            DataManagement.APSError -= HandleResponseError; // unsubscribe after use
            return null;
        }

        APSFolder? apsFolder = new APSFolder(hubId, projectId, result);
        DataManagement.APSError -= HandleResponseError; // unsubscribe after use
        return apsFolder;
    }

    /// <summary>
    /// Reads one folder by its Id. Only IsError is checked here, so a null result without an error
    /// flag still produces an APSFolder.
    /// </summary>
    public static APSFolder? GetAPSFolder(string hubId, string projectId, string folderId)
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetAPSFolder)}");

        if (!_tokenHandler.IsTokenActive()) { _tokenHandler.RefreshToken(); }
        ResetResponseError();
        // subscribe to any generated errors
        DataManagement.APSError += HandleResponseError;

        DataManagement dataManagement = CreateDataManagementService();
        Folder? result = dataManagement.GetFolder(TokenHandler.CurrentToken, hubId, projectId, folderId);
        if (IsError())
        {
            DataManagement.APSError -= HandleResponseError; // unsubscribe after use
            return null;
        }

        APSFolder? apsFolder = new APSFolder(hubId, projectId, result);
        DataManagement.APSError -= HandleResponseError; // unsubscribe after use
        return apsFolder;
    }

    /// <summary>
    /// Reads one project. Callers use the returned Id and Type, for example to decide the BIM 360
    /// upload path.
    /// </summary>
    public static APSProject? GetAPSProject(string hubId, string projectId)
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetAPSProject)}");

        if (!_tokenHandler.IsTokenActive()) { _tokenHandler.RefreshToken(); }
        ResetResponseError();
        // subscribe to any generated errors
        DataManagement.APSError += HandleResponseError;

        DataManagement dataManagement = CreateDataManagementService();
        Project? result = dataManagement.GetProject(TokenHandler.CurrentToken, hubId, projectId);
        if (IsError())
        {
            DataManagement.APSError -= HandleResponseError; // unsubscribe after use
            return null;
        }

        APSProject? apsProject = new APSProject(hubId, result);
        DataManagement.APSError -= HandleResponseError; // unsubscribe after use
        return apsProject;
    }

    /// <summary>
    /// Reads one hub by Id and returns null on an error.
    /// </summary>
    public static APSHub? GetAPSHub(string hubId)
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetAPSHub)}");

        if (!_tokenHandler.IsTokenActive()) { _tokenHandler.RefreshToken(); }
        ResetResponseError();
        // subscribe to any generated errors
        DataManagement.APSError += HandleResponseError;

        DataManagement dataManagement = CreateDataManagementService();
        Hub? result = dataManagement.GetHub(TokenHandler.CurrentToken, hubId);
        if (IsError())
        {
            DataManagement.APSError -= HandleResponseError; // unsubscribe after use
            return null;
        }

        APSHub? apsHub = new APSHub(result);
        DataManagement.APSError -= HandleResponseError; // unsubscribe after use
        return apsHub;
    }

    /// <summary>
    /// Lists every hub the current token can see and wraps each as an APSHub. Returns null on an
    /// error.
    /// </summary>
    public static List<APSHub>? GetAPSHubs()
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetAPSHubs)}");

        if (!_tokenHandler.IsTokenActive()) { _tokenHandler.RefreshToken(); }
        ResetResponseError();
        // subscribe to any generated errors
        DataManagement.APSError += HandleResponseError;

        DataManagement dataManagement = CreateDataManagementService();
        Hubs? result = dataManagement.GetHubs(TokenHandler.CurrentToken);
        if (IsError())
        {
            DataManagement.APSError -= HandleResponseError; // unsubscribe after use
            return null;
        }

        var lst = result.Data;
        Func<Hub, APSHub> func = (Hub hub) => new APSHub(hub);

        List<APSHub>? hubs = new List<APSHub>(lst.Select(func).ToList());
        DataManagement.APSError -= HandleResponseError; // unsubscribe after use
        return hubs;
    }

    /// <summary>
    /// Lists the projects of one hub, each wrapped with the hub Id. Returns null on an error.
    /// </summary>
    public static List<APSProject>? GetAPSProjects(string hubId)
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetAPSProjects)}");

        if (!_tokenHandler.IsTokenActive()) { _tokenHandler.RefreshToken(); }
        ResetResponseError();
        // subscribe to any generated errors
        DataManagement.APSError += HandleResponseError;

        DataManagement dataManagement = CreateDataManagementService();
        Projects? result = dataManagement.GetProjects(TokenHandler.CurrentToken, hubId);
        if (IsError())
        {
            DataManagement.APSError -= HandleResponseError; // unsubscribe after use
            return null;
        }

        List<APSProject>? projects = new List<APSProject>(result.Data.Select((Project project) => new APSProject(hubId, project)).ToList());
        DataManagement.APSError -= HandleResponseError; // unsubscribe after use
        return projects;
    }

    /// <summary>
    /// Lists the top folders of a project. Returns null on an error.
    /// </summary>
    public static List<APSFolder>? GetProjectTopAPSFolders(string hubId, string projectId)
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetProjectTopAPSFolders)}");

        if (!_tokenHandler.IsTokenActive()) { _tokenHandler.RefreshToken(); }
        ResetResponseError();
        // subscribe to any generated errors
        DataManagement.APSError += HandleResponseError;

        DataManagement dataManagement = CreateDataManagementService();
        TopFolders? result = dataManagement.GetProjectTopFolders(TokenHandler.CurrentToken, hubId, projectId);
        if (IsError())
        {
            DataManagement.APSError -= HandleResponseError; // unsubscribe after use
            return null;
        }

        List<APSFolder>? folders = new List<APSFolder>(result.Data.Select((Folder folder) => new APSFolder(hubId, projectId, folder)).ToList());
        DataManagement.APSError -= HandleResponseError; // unsubscribe after use
        return folders;
    }

    /// <summary>
    /// The label depends only on whether OAuthHandler holds a user, not on the token state.
    /// </summary>
    public static string GetAuthenticationButtonLabel()
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetAuthenticationButtonLabel)}");

        if (OAuthHandler.User == null) { return "Login"; }
        return "Logout";
    }

    /// <summary>
    /// Recomputes IsNotLogging from the token first, so a missing token counts as an error even
    /// when no event fired. Returns true if any flag is set.
    /// </summary>
    public static bool IsError()
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(IsError)}");

        bool num = false;

        if (TokenHandler.CurrentToken == null)
        {
            IsNotLogging = true;
        }
        else
        {
            IsNotLogging = false;
        }

        if (IsNotLogging) { num = true; }
        if (IsUnauthorized) { num = true; }
        if (IsForbidden) { num = true; }
        if (IsNotFound) { num = true; }
        if (IsUnknownError) { num = true; }
        if (IsConflict) { num = true; }
        if (IsLocked) { num = true; }
        if (IsApiDownOrUpgrade) { num = true; }
        if (IsReachRateLimit) { num = true; }
        if (IsApiTemporaryError) { num = true; }
        if (IsInvalidInput) { num = true; }

        return num;
    }

    /// <summary>
    /// The first matching flag wins, in the order listed. IsNotFound has no branch, so a 404 alone
    /// gives "" and ShowErrorMessage shows nothing.
    /// </summary>
    public static string GetErrorMessage()
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetErrorMessage)}");

        string text = "";
        if (IsUnauthorized || IsNotLogging)
        {
            text = "Verify Authentication and try again.";
        }
        else if (IsForbidden)
        {
            text = "The request was successfully validated but permission is not granted or the application has not been white-listed. \r\nDo not try again unless you solve permissions first.";
        }
        else if (IsConflict)
        {
            text = "The server encountered a conflict while processing your request. \r\nThis typically occurs when there is a conflict with the current state of the resource, \r\nsuch as attempting to create a resource that already exists or updating a resource with outdated information.";
        }
        else if (IsLocked)
        {
            text = "The requested resource is currently locked and cannot be accessed or modified at this time. \r\nThis lock may be temporary, and the resource will become available for requests at a later time.";
        }
        else if (IsReachRateLimit)
        {
            text = "The Autodesk Application Platform application’s rate limit for the resource has been exhausted. Please try again later.";
        }
        else if (IsApiDownOrUpgrade)
        {
            text = "The Autodesk Application Platform API is down, or being upgraded.";
        }
        else if (IsInvalidInput)
        {
            text = "The server could not process your request due to a bad or malformed request. \r\nThis typically occurs when the request contains invalid syntax, missing or incorrect parameters, \r\nor data that does not conform to the expected format.";
        }
        else if (IsApiTemporaryError)
        {
            text = "This is usually a temporary error, for example in a high load situation \r\nor if an endpoint is temporarily having issues. Please try again later.";
        }
        else if (IsUnknownError)
        {
            text = "An unexpected error occurred while processing your request. \r\nPlease try again later or contact support for assistance.";
        }

        return text;
    }

    /// <summary>
    /// Shows the message from GetErrorMessage and shows nothing when it is empty.
    /// </summary>
    public static void ShowErrorMessage()
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(ShowErrorMessage)}");

        string errorMessage = GetErrorMessage();
        if (string.IsNullOrEmpty(errorMessage)) { return; }
        _messageBoxService.Show(errorMessage, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation);

    }

    public static void ShowErrorWhenThereIsNoHubs()
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(ShowErrorWhenThereIsNoHubs)}");

        _messageBoxService.Show("No hub found for the provided criteria.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Exclamation);

    }

    /// <summary>
    /// Returns "First Last - email" for the signed-in user, or "N/A" when there is none.
    /// </summary>
    public static string GetUserInformation()
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetUserInformation)}");

        if (OAuthHandler.User == null) { return NotAvailableContent; }
        return $"{OAuthHandler.User.FirstName} {OAuthHandler.User.LastName} - {OAuthHandler.User.EmailId}";
    }

    /// <summary>
    /// Lists every .rvt file below diProj and keeps those in the category folders. X-ray files are
    /// always allowed through here, since true is passed for includedXrayCategory.
    /// </summary>
    public static List<FileInfo> GetRevitModelFilesToUpload(DirectoryInfo diProj, bool includedSolvedCategory, List<OptSet> optSets)
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetRevitModelFilesToUpload)}");

        var filePaths = _fileSystemProvider.Directory.GetFiles(diProj!.FullName, "*.rvt", SearchOption.AllDirectories).ToList();
        var files = filePaths.Select(path => new FileInfo(path)).ToList();
        var files2 = GetFilesToUpload(diProj, files, includedSolvedCategory, optSets, true);
        return files2;
    }

    public static List<FileInfo> GetNonRevitModelFilesToUpload(DirectoryInfo diProj, bool includedSolvedCategory, List<OptSet>? optSets = null, bool includedXrayCategory = true)
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetNonRevitModelFilesToUpload)}");

        // Every file below diProj is listed. Only an exact, case-sensitive ".rvt" extension is
        // excluded, so ".RVT" files pass this filter.
        var filePaths = _fileSystemProvider.Directory.GetFiles(diProj!.FullName, "*.*", SearchOption.AllDirectories).ToList();
        var files = filePaths.Select(path => new FileInfo(path)).Where((FileInfo file) => file.Extension != ".rvt").ToList();
        var files2 = GetFilesToUpload(diProj, files, includedSolvedCategory, optSets, includedXrayCategory);

        return files2;
    }

    /// <summary>
    /// Keeps three kinds of file. A Solved file sits in a Solved folder directly under a folder
    /// with diProj's name. An X-ray file sits in an X-ray folder at that same level and has a
    /// selected option set code in its file name. An Option Sets file sits in diProj\Option
    /// Sets\&lt;set&gt;, where &lt;set&gt; contains a selected code. Folders are compared by name
    /// only.
    /// </summary>
    private static List<FileInfo> GetFilesToUpload(DirectoryInfo diProj, List<FileInfo> files, bool includedSolvedCategory, List<OptSet>? optSets = null, bool includedXrayCategory = true)
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetFilesToUpload)}");

        if (!files.Any())
            return files;

        var newFiles = new List<FileInfo>();
        var selOptSetCodes = new List<string>();
        // With optSets null or nothing selected, the code list is empty, so no Option Sets or
        // X-ray file passes.
        if (optSets != null) selOptSetCodes = optSets
                         .Where(optSet => optSet.IsSelected)
                         .Select(optSet => optSet.Code)
                         .ToList();

        // get reverse list so items moved to option sets directory will not throw an error
        for (int i = files.Count - 1; i >= 0; i--)
        {
            var fi = files[i];
            // Revit backups such as "Model.0001.rvt" are never uploaded.
            if (IsRevitBackupFile(fi)) { continue; } // ignore revit backup files
            var parentDir = fi.Directory!.Parent;

            // solved file to include
            var isSolvedFile = fi.Directory.Name == SolvedCategory && diProj.Name == parentDir!.Name;
            // xray file to include
            var isXrayFile = fi.Directory.Name == OptionSetsXrayCategory && diProj.Name == parentDir!.Name;
            if (!includedXrayCategory) isXrayFile = false;
            // check if option sets
            var isOptionSetsFile = false;
            // Checks the grandparent by name, so the file must be exactly two levels below diProj.
            // parentDir.Parent is assumed non-null here.
            if (parentDir!=null) isOptionSetsFile = parentDir.Name == OptionSetsCategory && diProj.Name == parentDir.Parent!.Name;

            // && binds tighter than ||, so this is three separate alternatives: a Solved file when
            // Solved is included, an Option Sets file whose folder holds a selected code, or an
            // X-ray file whose name holds one. The output comes out in reverse of the listing
            // order.
            if ((includedSolvedCategory && isSolvedFile || isOptionSetsFile && (!IsParentFolderNotSelectedOptSet(fi, selOptSetCodes)) || isXrayFile && (!IsFileNameNotSelectedOptSet(fi, selOptSetCodes))))
                newFiles.Add(fi); // add files to upload to aps
        }

        return newFiles;
    }

    /// <summary>
    /// Returns true when none of the selected codes appears in the file's directory name. The match
    /// is a case-sensitive substring test.
    /// </summary>
    private static bool IsParentFolderNotSelectedOptSet(FileInfo fiTmp, List<string> selOptSetCodes)
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(IsParentFolderNotSelectedOptSet)}");

        var codes = selOptSetCodes.Where(code => fiTmp.Directory!.Name.Contains(code));
        if (!codes.Any()) { return true; } 
        return false;
    }

    /// <summary>
    /// Returns true when none of the selected codes appears in the file name, using the same
    /// case-sensitive substring test.
    /// </summary>
    private static bool IsFileNameNotSelectedOptSet(FileInfo fiTmp, List<string> selOptSetCodes)
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(IsFileNameNotSelectedOptSet)}");

        var codes = selOptSetCodes.Where(code => fiTmp.Name.Contains(code));
        if (!codes.Any()) { return true; }
        return false;
    }

    private static bool IsRevitBackupFile(FileInfo fiTmp)
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(IsRevitBackupFile)}");

        if (!fiTmp.Name.Contains('.')) { return false; }
        // Drops the last extension and then one more. "Model.0001.rvt" becomes "Model.0001", then
        // "Model", and the pattern becomes "Model.####.rvt". For "Model.rvt" both steps leave
        // "Model", so the pattern "Model.####.rvt" does not match.
        var rvtFileShortName = $"{Path.GetFileNameWithoutExtension(fiTmp.Name[..fiTmp.Name.LastIndexOf(".")])}.";
        
        // With CompareMethod.Binary the Like test is case-sensitive, and each # matches one digit,
        // so exactly four digits are required.
        if (Operators.LikeString(fiTmp.Name, $"{rvtFileShortName}####.rvt", CompareMethod.Binary)) { return true; }
        return false;
    }

    /// <summary>
    /// Builds a one-level tree: the Option Sets folder below the folder saved in the GarbeRen
    /// settings, each option set subfolder, and only the cloud models inside them. Throws when the
    /// settings path, hub, project or folder cannot be read. Returns an empty APSFolder when the
    /// document belongs to another project or no Option Sets folder exists.
    /// </summary>
    public static APSFolder? GetOptionSetsFolders(Document _doc)
    {
        Logger.LogDebug($"{nameof(APSTools)}.{nameof(GetOptionSetsFolders)}");

        string garbeRenXmlPath = GarbeRenDefaults.GetGarbeRenXML(_doc);
        if (string.IsNullOrEmpty(garbeRenXmlPath))
            throw new InvalidOperationException("Unable to retrieve GarbeRen XML path. The document may not be properly configured for GarbeRen.");

        var hubId = GarbeRenXml.GetAutodeskDocsSelHubSettings(garbeRenXmlPath);
        var projId = GarbeRenXml.GetAutodeskDocsSelProjectSettings(garbeRenXmlPath);

        // Returns before any network call when the saved project differs from the document's
        // project.
        if (projId != _doc.GetProjectId()) return new APSFolder();

        APSHub? hub = GetAPSHub(hubId);
        if (hub == null)
            throw new InvalidOperationException("Unable to retrieve APS Hub. Please check your connection and permissions.");

        APSProject? project = GetAPSProject(hub.Id, GarbeRenXml.GetAutodeskDocsSelProjectSettings(garbeRenXmlPath));
        if (project == null)
            throw new InvalidOperationException("Unable to retrieve APS Project. Please check your connection and permissions.");

        APSFolder? folder = GetAPSFolder(hub.Id, project.Id, GarbeRenXml.GetAutodeskDocsSelFolderSettings(garbeRenXmlPath));
        if (folder == null)
            throw new InvalidOperationException("Unable to retrieve APS Folder. Please check your connection and permissions.");
        
        // find Option Sets folder
        APSFolder? optionSetsFolder = GetAPSFolder(hub.Id, project.Id, folder.Id, OptionSetsCategory, SearchOption.TopDirectoryOnly);
        if (optionSetsFolder != null)
        {
            // Each subfolder is attached even when it contains no cloud models.
            var folders = GetAPSFolders(hub.Id, project.Id, optionSetsFolder.Id);
            foreach (var fld in folders!)
            {
                optionSetsFolder.SubFoldersAndItems.Add(fld);
                var items = GetAPSItems(project.Id, fld.Id);
                // GetAPSItems returns a list on every path. Only cloud models are attached, so
                // other file types in the subfolder are left out of the tree.
                foreach (APSItem item in items!)
                {
                    if (item is APSRevitCloudModel) fld.SubFoldersAndItems.Add(item);
                }
            }
        }
        else
        {
            optionSetsFolder = new APSFolder();
        }

        return optionSetsFolder;
    }

}
