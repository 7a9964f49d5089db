/*
 * Stores per-file options in the shared XML file under a FileOptions element. Each entry is a
 * FileOption element keyed by a GUID attribute and located by a FilePath attribute. FilePath holds
 * a path relative to a project information path that the caller passes in. Writers load the
 * document, remove or replace entries, and save the whole file. Readers turn elements into DTOs
 * through PopulateFileOptFromElement, and EditFileOpt builds elements through
 * CreateFileOptionElement, so those two helpers define the stored format together. The readers
 * skip ValRootElem and use xDoc.Root directly.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Helpers;
using GarbeRen.DataIsolation.Interfaces;

namespace GarbeRen.DataIsolation.DAOs
{
    public class FileOptDao : IFileOptDao
    {
        readonly string garberenXmlPath;
        readonly IGarbeRenXmlService garbeRenXmlService;

        public FileOptDao(string garberensXmlPath, IGarbeRenXmlService garbeRenXmlService)
        {
            this.garberenXmlPath = garberensXmlPath ?? throw new ArgumentNullException(nameof(garberensXmlPath), "GarberensXmlPath cannot be null.");
            this.garbeRenXmlService = garbeRenXmlService ?? throw new ArgumentNullException(nameof(garbeRenXmlService), "GarbeRenXmlService cannot be null.");
        }

        /// <summary>
        /// Removes every FileOption whose GUID matches fileOpt.GUID ignoring case. It saves even
        /// when nothing matched.
        /// </summary>
        public void DeleteFileOpt(FileOptDto fileOpt)
        {
            if (!garbeRenXmlService.ValRootElem(garberenXmlPath, "FileOptions", true))
            {
                return;
            }
            var xDoc = garbeRenXmlService.GetXdoc(garberenXmlPath);

            var root = xDoc.Root.Element("FileOptions");
            if (root == null) { return; }

            // ToList takes a snapshot before anything is removed, because removing elements while
            // a lazy Elements query is being enumerated would end the iteration early.
            var xFileOpts = root.Elements().Where(xelem => xelem.Attribute("GUID")?.Value.ToLower() == fileOpt.GUID.ToLower()).ToList();
            xFileOpts.ForEach(x => x.Remove());

            garbeRenXmlService.SaveXdoc(xDoc, garberenXmlPath);
        }

        /// <summary>
        /// Delete-then-insert: any entry with the same GUID is removed first, and a new one is
        /// written only if there is a rule or a valid condition. Otherwise the edit deletes
        /// the entry outright.
        /// </summary>
        public bool EditFileOpt(string autodeskProjectInformationPath, FileOptDto fileOpt)
        {
            // The stored FilePath is relative to autodeskProjectInformationPath, so GetFileOpt
            // must be given the same base path to find this entry again.
            var absoluteFilePath = fileOpt.FileModel.FilePath;
            var relFilePath = Tools.GetRelativePath(absoluteFilePath, autodeskProjectInformationPath);

            garbeRenXmlService.CreateNewFileIfDontExist(garberenXmlPath);

            if (!garbeRenXmlService.ValRootElem(garberenXmlPath, "FileOptions", true))
            {
                return false;
            }
            var xDoc = garbeRenXmlService.GetXdoc(garberenXmlPath);

            var root = xDoc.Root.Element("FileOptions");
            if (root == null) 
            { 
                return false; 
            }

            // All entries with this GUID, in any case, are removed first. A replacement, if
            // written, is appended at the end of FileOptions rather than at the old position.
            var xFileOpts = root.Elements().Where(xelem => string.Equals(xelem.Attribute("GUID")?.Value, fileOpt.GUID, StringComparison.OrdinalIgnoreCase)).ToList();
            xFileOpts.ForEach(x => x.Remove());

            bool hasRule = !string.IsNullOrEmpty(fileOpt.Rule);

            // Any valid condition is enough. Conditions are still filtered one by one
            // in CreateFileOptionElement, so an entry may be saved with fewer conditions than
            // given.
            bool hasOneValidCondition = fileOpt.Conditions.Any(c => c != null && !string.IsNullOrEmpty(c.Name) && !string.IsNullOrEmpty(c.Rule));

            if (hasRule || hasOneValidCondition)
            {
                var xFileOpt = CreateFileOptionElement(fileOpt, relFilePath);
                root.Add(xFileOpt);
            }

            garbeRenXmlService.SaveXdoc(xDoc, garberenXmlPath);

            return true;
        }

        public string getDatabaseIdentifier()
        {
            return garberenXmlPath;
        }

        /// <summary>
        /// Always returns a DTO that carries the given fileModel. When no entry matches, only that
        /// is set; when one matches, the stored fields are filled in and FileModel is kept as
        /// the given one.
        /// </summary>
        public FileOptDto GetFileOpt(string autodeskProjectInformationPath, FileModelDto fileModel)
        {
            var fileOpt = new FileOptDto
            {
                FileModel = fileModel
            };

            var absoluteFilePath = fileModel.FilePath;
            var relFilePath = Tools.GetRelativePath(absoluteFilePath, autodeskProjectInformationPath);

            var xDoc = garbeRenXmlService.GetXdoc(garberenXmlPath);

            var root = xDoc.Root.Element("FileOptions");
            if (root == null) 
            {
                return fileOpt;
            }

            // Entries are matched by relative path ignoring case, and the first match wins.
            foreach (var xFileOpt in root.Elements())
            {
                var attribute = xFileOpt.Attribute("FilePath");
                if (attribute == null || !string.Equals(attribute.Value, relFilePath, StringComparison.OrdinalIgnoreCase)) { continue; };

                PopulateFileOptFromElement(fileOpt, xFileOpt);
                // PopulateFileOptFromElement replaces FileModel with a new DTO that holds only the
                // stored relative path, so the caller's model is put back here.
                fileOpt.FileModel = fileModel;

                break;
            }
            return fileOpt;
        }

        /// <summary>
        /// Finds the entry by an exact, case-sensitive GUID comparison, unlike EditFileOpt and
        /// DeleteFileOpt. When nothing matches, it returns a new, unfilled DTO rather than null.
        /// </summary>
        public FileOptDto GetFileOpt(string guid)
        {
            FileOptDto fileOpt = new FileOptDto();

            var xDoc = garbeRenXmlService.GetXdoc(garberenXmlPath);

            var root = xDoc.Root.Element("FileOptions");
            if (root == null)
            {
                return fileOpt;
            }
            var xFileOpts = root.Elements();

            foreach (var xFileOpt in xFileOpts)
            {
                var attribute = xFileOpt.Attribute("GUID");
                if (attribute == null || attribute.Value != guid) { continue; }

                PopulateFileOptFromElement(fileOpt, xFileOpt);

                break;
            }

            return fileOpt;
        }

        /// <summary>
        /// Returns one DTO per FileOption, ordered by FilePath text, or an empty list when
        /// FileOptions is absent. Each FileModel holds the stored relative path, not an absolute
        /// one.
        /// </summary>
        public IList<FileOptDto> GetFileOpts()
        {
            List<FileOptDto> fileOpts = new List<FileOptDto>();

            var xDoc = garbeRenXmlService.GetXdoc(garberenXmlPath);
            var root = xDoc.Root.Element("FileOptions");
            var xFileOpts = root?.Elements().OrderBy(xelem => (string)xelem.Attribute("FilePath"));

            if (xFileOpts == null)
            {
                return fileOpts;
            }

            foreach (XElement xFileOpt in xFileOpts)
            {
                var fileOpt = new FileOptDto();

                PopulateFileOptFromElement(fileOpt, xFileOpt);

                fileOpts.Add(fileOpt);
            }

            return fileOpts;
        }

        /// <summary>
        /// Fills fo from one FileOption element and always sets a new FileModel. Rule and
        /// RefreshOverrideSetting are set only when present, so absent ones leave whatever fo
        /// already held.
        /// </summary>
        static void PopulateFileOptFromElement(FileOptDto fo, XElement xFileOpt)
        {
            fo.GUID = xFileOpt.Attribute("GUID")?.Value;

            var fileModel = new FileModelDto
            {
                FilePath = xFileOpt.Attribute("FilePath")?.Value
            };
            fo.FileModel = fileModel;

            XAttribute ruleAttr = xFileOpt.Attribute("Rule");
            if (ruleAttr != null)
            {
                fo.Rule = ruleAttr.Value;
            }

            XAttribute refreshAttr = xFileOpt.Attribute("RefreshOverrideSetting");
            if (refreshAttr != null)
            {
                // bool.Parse accepts "true" or "false" in any case, which covers what
                // CreateFileOptionElement writes. Any other text throws FormatException out of
                // this method.
                fo.RefreshOverrideSetting = bool.Parse(refreshAttr.Value);
            }

            // Every child element is read as a condition regardless of its name, and a missing
            // Name or Rule becomes null. Conditions are appended to fo.Conditions, and each one
            // points back to fo.
            foreach (XElement xCond in xFileOpt.Elements())
            {
                try
                {
                    FileOptCondDto condition = new FileOptCondDto();
                    condition.FileOpt = fo;
                    condition.Rule = xCond.Attribute("Rule")?.Value;
                    condition.Name = xCond.Attribute("Name")?.Value;
                    fo.Conditions.Add(condition);
                }
                catch (Exception ex)
                {
                    continue;
                }
            }
        }

        /// <summary>
        /// Builds one FileOption element from fileOpt, and a null GUID makes the XAttribute
        /// constructor throw ArgumentNullException. Rule is omitted when empty, and only conditions
        /// with both Name and Rule are written. Example: conditions (A, "x"), (B, "") and ("", "y")
        /// yield a single Condition element, for A.
        /// </summary>
        static XElement CreateFileOptionElement(FileOptDto fileOpt, string relFilePath)
        {
            XElement xFileOpt = new XElement("FileOption");
            xFileOpt.Add(new XAttribute("GUID", fileOpt.GUID));
            xFileOpt.Add(new XAttribute("FilePath", relFilePath));

            if (!string.IsNullOrEmpty(fileOpt.Rule))
            {
                xFileOpt.Add(new XAttribute("Rule", fileOpt.Rule));
            }

            // XAttribute writes the bool as lowercase "true" or "false", which bool.Parse reads
            // back when the entry is loaded.
            xFileOpt.Add(new XAttribute("RefreshOverrideSetting", fileOpt.RefreshOverrideSetting));
            foreach (FileOptCondDto condition in fileOpt.Conditions)
            {
                if (string.IsNullOrEmpty(condition.Name) || string.IsNullOrEmpty(condition.Rule))
                { continue; }
                XElement xCondition = new XElement("Condition");
                xCondition.Add(new XAttribute("Name", condition.Name));
                xCondition.Add(new XAttribute("Rule", condition.Rule));
                xFileOpt.Add(xCondition);
            }
            return xFileOpt;
        }
    }
}
