using System.IO.Compression;
using System.Text.RegularExpressions;
using GarbeRen.Common;
using GarbeRen.Common.Models;

namespace GarbeRen.Revit
{
    /// <summary>
    /// File and folder work of the solve and clean-up jobs: copying job folders, removing what a
    /// lot job leaves behind, zipping published sheets, and renaming an option set's solved output.
    /// </summary>
    public static class FileTools
    {
        /// <summary>Revit's numbered backup copies, such as "Lot 5.0003.rvt".</summary>
        private static readonly Regex RevitBackup = new Regex(@"\.\d{4}\.rvt$", RegexOptions.IgnoreCase);

        /// <summary>
        /// State of the upgrade command's walk through an Autodesk Docs folder: the Revit session,
        /// the new destination folder (left out of the walk) and the files counted and done.
        /// </summary>
        public static UIApplication app;
        public static string initialFolderId;
        public static int total;
        public static int done;

        public static void EnsureFolderExists(string path)
        {
            if (!Directory.Exists(path)) Directory.CreateDirectory(path);
        }

        /// <summary>Lets a copied file be overwritten or deleted later.</summary>
        public static void ClearReadOnlyAttribute(string path)
        {
            if (!File.Exists(path)) return;
            var attributes = File.GetAttributes(path);
            if ((attributes & FileAttributes.ReadOnly) != 0)
                File.SetAttributes(path, attributes & ~FileAttributes.ReadOnly);
        }

        /// <summary>Copies source into target, subfolders included, overwriting files there.</summary>
        public static void CopyAll(string source, string target)
        {
            Logger.LogDebug($"{nameof(FileTools)}.{nameof(CopyAll)}");
            EnsureFolderExists(target);
            foreach (string file in Directory.GetFiles(source))
            {
                string copy = Path.Combine(target, Path.GetFileName(file));
                ClearReadOnlyAttribute(copy);
                File.Copy(file, copy, true);
            }
            foreach (string dir in Directory.GetDirectories(source))
                CopyAll(dir, Path.Combine(target, Path.GetFileName(dir)));
        }

        /// <summary>
        /// Copies source into target like CopyAll, but a file that fails is recorded and the copy
        /// goes on; one result per file.
        /// </summary>
        public static List<FileCopyResult> CopyAllWithErrorHandling(string source, string target)
        {
            Logger.LogDebug($"{nameof(FileTools)}.{nameof(CopyAllWithErrorHandling)}");
            var results = new List<FileCopyResult>();
            EnsureFolderExists(target);
            foreach (string file in Directory.GetFiles(source))
            {
                var result = new FileCopyResult { SourcePath = file, DestinationPath = Path.Combine(target, Path.GetFileName(file)) };
                try
                {
                    ClearReadOnlyAttribute(result.DestinationPath);
                    File.Copy(file, result.DestinationPath, true);
                    result.Success = true;
                }
                catch (Exception ex)
                {
                    result.ErrorMessage = ex.Message;
                    Logger.LogWarning(ex);
                }
                results.Add(result);
            }
            foreach (string dir in Directory.GetDirectories(source))
                results.AddRange(CopyAllWithErrorHandling(dir, Path.Combine(target, Path.GetFileName(dir))));
            return results;
        }

        /// <summary>The Revit projects under dir, subfolders included, without backup copies.</summary>
        public static List<string> SearchFiles(string dir)
        {
            return Directory.GetFiles(dir, "*.rvt", SearchOption.AllDirectories).Where(f => !RevitBackup.IsMatch(f)).ToList();
        }

        /// <summary>Removes the files and subfolders in dirPath; the folder itself stays.</summary>
        public static void DeleteDirectoryContents(string dirPath)
        {
            var dir = new DirectoryInfo(dirPath);
            if (!dir.Exists) return;
            foreach (FileInfo file in dir.GetFiles())
            {
                ClearReadOnlyAttribute(file.FullName);
                file.Delete();
            }
            foreach (DirectoryInfo sub in dir.GetDirectories())
            {
                DeleteDirectoryContents(sub.FullName);
                sub.Delete();
            }
        }

        /// <summary>Removes Revit's numbered backup copies from the folder (not its subfolders).</summary>
        public static void DeleteBackupRevitFiles(DirectoryInfo dir)
        {
            foreach (FileInfo file in dir.GetFiles("*.rvt").Where(f => RevitBackup.IsMatch(f.Name)))
            {
                ClearReadOnlyAttribute(file.FullName);
                file.Delete();
            }
        }

        /// <summary>
        /// Whether a file at the top of a finished lot job's folder goes when everything is cleaned
        /// up: all do but garberen.xml, and on a workstation the user's own settings file.
        /// </summary>
        public static bool ShouldDeleteDispatchNote(FileInfo fi, bool isServer)
        {
            if (fi.Name.Equals("garberen.xml", StringComparison.OrdinalIgnoreCase)) return false;
            if (!isServer && fi.Name.Equals($"garberen-{Environment.UserName}.xml", StringComparison.OrdinalIgnoreCase)) return false;
            return true;
        }

        /// <summary>
        /// Removes the folders and files of the post-solve clean-up list from the project folder,
        /// matched by name. Revit models and garberen.xml are left for the last step of the clean-up
        /// (the job folder clean-up reads garberen.xml first).
        /// </summary>
        public static void ProcessExcludedFiles(List<FileInfo> cleanUpList, DirectoryInfo projectDir, DispatchNote dn)
        {
            Logger.LogDebug($"{nameof(FileTools)}.{nameof(ProcessExcludedFiles)}");
            foreach (FileInfo item in cleanUpList)
            {
                string path = Path.Combine(projectDir.FullName, item.Name);
                if (Directory.Exists(path))
                {
                    DeleteDirectoryContents(path);
                    Directory.Delete(path);
                }
                else if (File.Exists(path) && !path.EndsWith(".rvt", StringComparison.OrdinalIgnoreCase)
                         && !item.Name.Equals("garberen.xml", StringComparison.OrdinalIgnoreCase))
                {
                    ClearReadOnlyAttribute(path);
                    File.Delete(path);
                }
            }
        }

        /// <summary>
        /// Empties a job folder before its working copy is put back, keeping the job file and the
        /// files just published.
        /// </summary>
        public static void CleanDirExceptJobAndPublished(string dirPath, List<string> publishedFiles)
        {
            Logger.LogDebug($"{nameof(FileTools)}.{nameof(CleanDirExceptJobAndPublished)}");
            var keep = new HashSet<string>((publishedFiles ?? new List<string>()).Select(Path.GetFullPath), StringComparer.OrdinalIgnoreCase);
            var dir = new DirectoryInfo(dirPath);
            if (!dir.Exists) return;
            foreach (FileInfo file in dir.GetFiles("*", SearchOption.AllDirectories))
            {
                if (keep.Contains(file.FullName) || file.Name.StartsWith(DispatchTools.JobPrefix, StringComparison.OrdinalIgnoreCase)) continue;
                ClearReadOnlyAttribute(file.FullName);
                file.Delete();
            }
            foreach (DirectoryInfo sub in dir.GetDirectories("*", SearchOption.AllDirectories).OrderByDescending(d => d.FullName.Length))
                if (!sub.EnumerateFileSystemInfos().Any()) sub.Delete();
        }

        /// <summary>
        /// Zips the files of sourceFolder matching pattern into zipPath. With deleteSources the
        /// zipped files are removed, and from outputFiles too.
        /// </summary>
        public static void ZipFiles(string sourceFolder, string zipPath, string pattern, bool deleteSources, List<string> outputFiles)
        {
            Logger.LogDebug($"{nameof(FileTools)}.{nameof(ZipFiles)}");
            if (File.Exists(zipPath)) File.Delete(zipPath);
            string[] files = Directory.GetFiles(sourceFolder, pattern);
            using (ZipArchive zip = ZipFile.Open(zipPath, ZipArchiveMode.Create))
                foreach (string file in files)
                    zip.CreateEntryFromFile(file, Path.GetFileName(file));
            if (!deleteSources) return;
            foreach (string file in files)
            {
                File.Delete(file);
                outputFiles?.RemoveAll(f => string.Equals(f, file, StringComparison.OrdinalIgnoreCase));
            }
        }

        /// <summary>"12.3 GB free of 476.9 GB on C:\", or "" when the drive cannot be read.</summary>
        public static string GetDiskSpaceInfo(string path)
        {
            try
            {
                var drive = new DriveInfo(Path.GetPathRoot(Path.GetFullPath(path)));
                const double gb = 1024d * 1024 * 1024;
                return $"{drive.AvailableFreeSpace / gb:0.0} GB free of {drive.TotalSize / gb:0.0} GB on {drive.Name}";
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
                return "";
            }
        }

        /// <summary>
        /// After an option set's code changes, renames its solved output in the project's option-set
        /// folders (plain, Xray and QC): the folder named after the code (and its mirrored "M-" twin)
        /// and the files in it whose names hold the old code.
        /// </summary>
        public static void RenameOptionSetFilesAndDirectory(Document doc, OptSet oldOptionSet, OptSet newOptionSet)
        {
            Logger.LogDebug($"{nameof(FileTools)}.{nameof(RenameOptionSetFilesAndDirectory)}");
            if (oldOptionSet.Code == newOptionSet.Code) return;
            DirectoryInfo projectDir = GarbeRenDefaults.GetProjectDir(doc);
            if (projectDir == null) return;

            foreach (string category in new[] { GarbeRenDefaults.OptionSetsCategory, GarbeRenDefaults.OptionSetsXrayCategory, GarbeRenDefaults.OptionSetsQCCategory })
            {
                foreach (string prefix in new[] { "", global::GarbeRen.Common.GarbeRenDefaults.PrefixMirrorOptionSet })
                {
                    var oldDir = new DirectoryInfo(Path.Combine(projectDir.FullName, category, prefix + oldOptionSet.Code));
                    if (!oldDir.Exists) continue;
                    foreach (FileInfo file in oldDir.GetFiles().Where(f => f.Name.Contains(oldOptionSet.Code)))
                        file.MoveTo(Path.Combine(oldDir.FullName, file.Name.Replace(oldOptionSet.Code, newOptionSet.Code)));
                    oldDir.MoveTo(Path.Combine(projectDir.FullName, category, prefix + newOptionSet.Code));
                }
            }
        }
    }
}
