/*
 * Keeps two independent lists of files and folders in the garberen XML file, the lot exclude list
 * and the post-lot exclude list, each under its own root element. Each entry is a File element
 * whose FilePath is relative to the garberen file. The getters resolve each stored path against
 * the garberen file's folder and return FileInfo objects. The savers replace a whole list with the
 * entries given. The paired methods differ only in the root element name they use.
 */
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Helpers;
using GarbeRen.DataIsolation.Interfaces;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace GarbeRen.DataIsolation.DAOs
{
    /// <summary>
    /// Keeps two lists of files and folders in the garberen XML file, each path stored relative to
    /// that file.
    /// </summary>
    public class LotExcludeFilesAndFoldersDao : ILotExcludeFilesAndFoldersDao, IDataAccessObject
    {
        private readonly string garberenXmlPath;
        private readonly IGarbeRenXmlService garbeRenXmlService;

        /// <summary>
        /// These names are shared by all four methods, so reading and writing agree on the layout.
        /// </summary>
        private const string rootElementNameLotExclude = "LotExcludeFilesAndFolders";
        private const string rootElementNamePostLotExclude = "PostLotExcludeFilesAndFolders";
        private const string attributeFilePath = "FilePath";
        private const string elementFile = "File";

        public string getDatabaseIdentifier()
        {
            return garberenXmlPath;
        }

        /// <summary>
        /// Returns an empty list when ValRootElem rejects the lot exclude root element.
        /// </summary>
        public IList<FileInfo> GetLotExcludeFilesAndFolders()
        {
            var garberenFile = new FileInfo(garberenXmlPath);
            var result = new List<FileInfo>();

            if (garbeRenXmlService.ValRootElem(garberenXmlPath, rootElementNameLotExclude, false))
            {
                var xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);
                // Entries are sorted by the stored relative text, not by the resolved path. An
                // entry missing FilePath sorts first as null and is then dropped by the catch
                // below.
                var xfiles = xdoc.Root.Element(rootElementNameLotExclude).Elements()
                    .OrderBy(xelem => (string)xelem.Attribute(attributeFilePath)).ToList();

                foreach (var xfile in xfiles)
                {
                    try
                    {
                        // Relative paths are resolved against the garberen file's folder. An entry
                        // with no FilePath attribute or an invalid path is skipped silently.
                        result.Add(new FileInfo(Path.Combine(garberenFile.DirectoryName, xfile.Attribute(attributeFilePath).Value)));
                    }
                    catch (Exception) { }
                }
            }

            return result;
        }

        public IList<FileInfo> GetPostLotExcludeFilesAndFolders()
        {
            var garberenFile = new FileInfo(garberenXmlPath);
            var result = new List<FileInfo>();

            if (garbeRenXmlService.ValRootElem(garberenXmlPath, rootElementNamePostLotExclude, false))
            {
                var xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);
                var xfiles = xdoc.Root.Element(rootElementNamePostLotExclude).Elements()
                    .OrderBy(xelem => (string)xelem.Attribute(attributeFilePath)).ToList();

                foreach (var xfile in xfiles)
                {
                    try
                    {
                        // Path.Combine returns the stored path unchanged when it is already
                        // rooted, so absolute entries also load.
                        result.Add(new FileInfo(Path.Combine(garberenFile.DirectoryName, xfile.Attribute(attributeFilePath).Value)));
                    }
                    catch (Exception) { }
                }
            }

            return result;
        }

        /// <summary>
        /// The file is created if needed and the root element is checked with the true flag before
        /// anything is written. The given files are then stored in list order.
        /// </summary>
        public void SaveLotExcludeFilesAndFolders(IList<FileInfo> files)
        {
            garbeRenXmlService.CreateNewFileIfDontExist(garberenXmlPath);
            if (!garbeRenXmlService.ValRootElem(garberenXmlPath, rootElementNameLotExclude, true)) return;

            var xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);
            var xroot = xdoc.Root.Element(rootElementNameLotExclude);
            // RemoveAll clears both children and attributes of the root element, so nothing from
            // the old list survives.
            xroot.RemoveAll();

            foreach (var file in files)
            {
                try
                {
                    var xfile = new XElement(elementFile);
                    // Stored relative to the garberen file so the set moves with it. A file whose
                    // relative path cannot be worked out is dropped without error.
                    xfile.Add(new XAttribute(attributeFilePath, Tools.GetRelativePath(file.FullName, garberenXmlPath)));
                    xroot.Add(xfile);
                }
                catch (Exception) { }
            }

            garbeRenXmlService.SaveXdoc(xdoc, garberenXmlPath, false);
        }

        /// <summary>
        /// Works like SaveLotExcludeFilesAndFolders but for the post-lot list. Only its own root
        /// element is cleared, so the other list is untouched.
        /// </summary>
        public void SavePostLotExcludeFilesAndFolders(IList<FileInfo> files)
        {
            garbeRenXmlService.CreateNewFileIfDontExist(garberenXmlPath);
            if (!garbeRenXmlService.ValRootElem(garberenXmlPath, rootElementNamePostLotExclude, true)) return;

            var xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);
            var xroot = xdoc.Root.Element(rootElementNamePostLotExclude);
            xroot.RemoveAll();

            foreach (var file in files)
            {
                try
                {
                    var xfile = new XElement(elementFile);
                    xfile.Add(new XAttribute(attributeFilePath, Tools.GetRelativePath(file.FullName, garberenXmlPath)));
                    xroot.Add(xfile);
                }
                catch (Exception) { }
            }

            garbeRenXmlService.SaveXdoc(xdoc, garberenXmlPath, false);
        }

        public LotExcludeFilesAndFoldersDao(string garberensXmlPath, IGarbeRenXmlService garbeRenXmlService)
        {
            this.garberenXmlPath = garberensXmlPath ?? throw new ArgumentNullException(nameof(garberensXmlPath), "GarberensXmlPath cannot be null.");
            this.garbeRenXmlService = garbeRenXmlService ?? throw new ArgumentNullException(nameof(garbeRenXmlService), "GarbeRenXmlService cannot be null.");
        }
    }
}
