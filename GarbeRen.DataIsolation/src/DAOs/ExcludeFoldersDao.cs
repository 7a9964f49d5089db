/*
 * Keeps a list of excluded folders in the shared XML file under a LotExcludeFolders element. Each
 * folder is a Folder element whose FolderPath attribute holds a relative path. Saving replaces the
 * whole list, turning each DirectoryInfo into a path relative to the XML file. Loading resolves
 * each stored path against the XML file's directory.
 */
using GarbeRen.DataIsolation.Interfaces;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace GarbeRen.DataIsolation.DAOs
{
    public class ExcludeFoldersDao : IExcludeFoldersDao
    {
        readonly string garberenXmlPath;
        readonly IGarbeRenXmlService garbeRenXmlService;
        private const string rootElemName = "LotExcludeFolders";
        private const string folderPathElemName = "FolderPath";
        private const string folderElemName = "Folder";

        public ExcludeFoldersDao(string garberensXmlPath, IGarbeRenXmlService garbeRenXmlService)
        {
            this.garberenXmlPath = garberensXmlPath ?? throw new ArgumentNullException(nameof(garberensXmlPath), "GarberensXmlPath cannot be null.");
            this.garbeRenXmlService = garbeRenXmlService ?? throw new ArgumentNullException(nameof(garbeRenXmlService), "GarbeRenXmlService cannot be null.");
        }

        public string getDatabaseIdentifier()
        {
            return garberenXmlPath;
        }

        /// <summary>
        /// Returns folders sorted by their stored path text. The list is empty, never null, when
        /// the root element is absent. Example: with the file at C:\proj\g.xml and FolderPath
        /// "lots\A", Path.Combine resolves the entry to C:\proj\lots\A.
        /// </summary>
        public IList<DirectoryInfo> GetLotExcludeFolders()
        {
            FileInfo garberenInfo = new FileInfo(garberenXmlPath);
            var results = new List<DirectoryInfo>();
            if (garbeRenXmlService.ValRootElem(garberenXmlPath, rootElemName, create: false))
            {
                XDocument doc = garbeRenXmlService.GetXdoc(garberenXmlPath);
                var xFolders = doc.Root.Element(rootElemName).Elements().OrderBy(xelem => (string)xelem.Attribute(folderPathElemName));
                foreach (var xFolder in xFolders)
                {
                    try
                    {
                        // A Folder without FolderPath casts to null, and Path.Combine then throws
                        // ArgumentNullException. The catch skips that entry instead of failing the
                        // whole read.
                        results.Add(new DirectoryInfo(Path.Combine(garberenInfo.DirectoryName, (string)xFolder.Attribute(folderPathElemName))));
                    }
                    catch (Exception)
                    {
                        continue;
                    }
                }
            }
            return results;
        }

        public void SaveLotExcludeFolders(IList<DirectoryInfo> excludeFolders)
        {
            // The file must exist before validation, which may add the root element because
            // create is true.
            garbeRenXmlService.CreateNewFileIfDontExist(garberenXmlPath);
            if (!garbeRenXmlService.ValRootElem(garberenXmlPath, rootElemName, create: true))
                return;

            XDocument doc = garbeRenXmlService.GetXdoc(garberenXmlPath);
            XElement root = doc.Root.Element(rootElemName);

            // Clearing first makes the save a full replacement, so folders not in excludeFolders
            // are dropped from the file.
            root.RemoveAll();

            foreach (var lotFolder in excludeFolders)
            {
                // A folder whose relative path cannot be built is skipped, so the remaining
                // folders are still written.
                try
                {
                    XElement xFolder = new XElement(folderElemName);
                    xFolder.Add(new XAttribute(folderPathElemName, DataIsolation.Helpers.Tools.GetRelativePath(lotFolder.FullName, garberenXmlPath)));
                    root.Add(xFolder);
                }
                catch (Exception)
                {
                    continue;
                }
            }
            garbeRenXmlService.SaveXdoc(doc, garberenXmlPath, false);
        }
    }
}
