using System;
using System.Collections.Generic;
using System.Linq;
using GarbeRen.DataIsolation.DTOs;
using System.Xml.Linq;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.Interfaces;

namespace GarbeRen.DataIsolation.DAOs
{
    /// <summary>
    /// Stores chosen project detail entries per drawing file under the ProjectDetails element, one
    /// ProjectFile element per file name.
    /// </summary>
    public class ProjectDetailsCategoryDao : IDataAccessObject, IProjectDetailsCategoryDao
    {
        public string getDatabaseIdentifier()
        {
            return this.garberenXmlPath;
        }

        #region Constructor

        /// <summary>
        /// Both arguments are required; the path is kept as given and also serves as the database
        /// identifier.
        /// </summary>
        public ProjectDetailsCategoryDao(string garberensXmlPath, IGarbeRenXmlService garbeRenXmlService)
        {
            if (garberensXmlPath == null)
                throw new ArgumentNullException("garberensXmlPath", "GarberensXmlPath cannot be null.");
            if (garbeRenXmlService == null)
                throw new ArgumentNullException("garbeRenXmlService", "GarbeRenXmlService cannot be null.");
            this.garberenXmlPath = garberensXmlPath;
            this.garbeRenXmlService = garbeRenXmlService;
        }

        #endregion

        #region Methods

        #region Get Methods

        /// <summary>
        /// Returns an empty list when the ProjectDetails element is absent or no ProjectFile
        /// matches the file name.
        /// </summary>
        public IList<ProjectDetailsCategoryDto> GetProjectDetails(string filename)
        {
            // list of results to return.
            List<ProjectDetailsCategoryDto> cats = new List<ProjectDetailsCategoryDto>();

            // verify the element we are seeking exists.
            if (this.garbeRenXmlService.ValRootElem(this.garberenXmlPath, "ProjectDetails", false))
            {
                XDocument xdoc = this.garbeRenXmlService.GetXdoc(this.garberenXmlPath);
                XElement xelemProjsDetailsProjs = xdoc.Root.Element("ProjectDetails");

                foreach (XElement xProjectFile in xelemProjsDetailsProjs.Elements())
                {
                    // File names match without regard to case, so "Lot1.dwg" and "LOT1.DWG" read
                    // the same entries.
                    if (xProjectFile.Attribute("FileName") != null && xProjectFile.Attribute("FileName").Value.Equals(filename, StringComparison.OrdinalIgnoreCase))
                    {
                        // Every matching ProjectFile contributes its categories, so duplicate file
                        // nodes yield concatenated categories.
                        foreach (XElement xCategory in xProjectFile.Elements())
                        {
                            XAttribute attrName = xCategory.Attribute("Name");
                            ProjectDetailsCategoryDto cat = new ProjectDetailsCategoryDto();
                            // Missing Name or Value attributes become empty strings rather than
                            // nulls, so callers never see null names.
                            cat.Name = attrName != null ? attrName.Value : string.Empty;

                            foreach (XElement xEntry in xCategory.Elements())
                            {
                                XAttribute attrEntryName = xEntry.Attribute("Name");
                                XAttribute attrEntryValue = xEntry.Attribute("Value");
                                cat.Entries.Add(new ProjectDetailsEntryDto()
                                {
                                    Name = attrEntryName != null ? attrEntryName.Value : string.Empty,
                                    Value = attrEntryValue != null ? attrEntryValue.Value : string.Empty
                                });
                            }

                            cats.Add(cat);
                        }
                    }
                }

            }
            return cats;
        }

        #endregion

        #region Save/Edit Methods

        /// <summary>
        /// Replaces all stored entries for the file with the checked entries of the given
        /// categories; unchecked entries are not written.
        /// </summary>
        public void SaveProjectDetails(string filename, IList<ProjectDetailsCategoryDto> cats)
        {
            // create a new file if it doesn't exist
            if (!this.garbeRenXmlService.ValRootElem(this.garberenXmlPath, "ProjectDetails", true))
            {
                // Nothing is saved when the ProjectDetails element cannot be validated or created.
                return;
            }

            XDocument xdoc = this.garbeRenXmlService.GetXdoc(this.garberenXmlPath);
            XElement xelemProjsDetailsProjs = xdoc.Root.Element("ProjectDetails");

            XElement xelemProjFile = null;

            // get the current version of the ProjectDetails xml for the given filename.
            IEnumerable<XElement> xsProjFiles =
                from XElement xTmpProjectFile
                    in xelemProjsDetailsProjs.Elements()
                where ((string)xTmpProjectFile.Attribute("FileName") != null &&
                        string.Equals((string)xTmpProjectFile.Attribute("FileName"), filename, StringComparison.OrdinalIgnoreCase))
                select xTmpProjectFile;

            // assuming a key node exists for the given 'filename' use that.
            // else create a new one.
            if (xsProjFiles.Any())
            {
                // Only the first matching ProjectFile is rewritten; any later duplicates keep
                // their old content.
                xelemProjFile = xsProjFiles.First();
                // Clearing the children before rebuilding keeps the FileName attribute and the
                // node's position in the document.
                xelemProjFile.RemoveNodes();
            }
            else
            {
                xelemProjFile = new XElement("ProjectFile");
                xelemProjFile.Add(new XAttribute("FileName", filename ));
                xelemProjsDetailsProjs.Add(xelemProjFile);
            }

            // now rebuild based on current values.
            foreach (ProjectDetailsCategoryDto cat in cats)
            {
                // are there any entries that are checked for this category
                IEnumerable<ProjectDetailsEntryDto> pdesChecked =
                    from ProjectDetailsEntryDto pdeTmp
                        in cat.Entries
                    where pdeTmp.IsChecked
                    select pdeTmp;

                // Categories with no checked entries are left out entirely, so reading them back
                // returns only categories that had a selection.
                if (pdesChecked.Any())
                {
                    // start the xml for category
                    XElement xelemCategory = new XElement("Category");
                    xelemCategory.Add(new XAttribute("Name", cat.Name));

                    // write each checked entry for the given category
                    foreach (ProjectDetailsEntryDto pde in pdesChecked)
                    {
                        XElement xelemEntry = new XElement("Entry");
                        xelemEntry.Add(new XAttribute("Name", pde.Name));
                        // a null value is written as an empty string.
                        var val = string.IsNullOrEmpty(pde.Value) ? "" : pde.Value;
                        xelemEntry.Add(new XAttribute("Value", val));
                        xelemCategory.Add(xelemEntry);
                    }

                    xelemProjFile.Add(xelemCategory);
                }
            }

            // This is a bit wasteful but at this point we don't know if any checked 'ProjectDetails' exist for the specified
            // project file (ie. 'filename').  If none do then it doesn't serve much purpose to save the empty 'ProjectDetails'
            // element in the Garberens.xml.
            if (!xelemProjFile.Elements().Any())
            {
                // A file with no checked entries leaves no ProjectFile node, so reading it back
                // returns an empty list.
                xelemProjFile.Remove(); // kill it
            }

            // The whole document is saved even when only this file's node changed.
            this.garbeRenXmlService.SaveXdoc(xdoc, this.garberenXmlPath);
        }



        #endregion

        #endregion

        #region Data Members

        private readonly string garberenXmlPath;
        private readonly IGarbeRenXmlService garbeRenXmlService;

        #endregion
    }
}
