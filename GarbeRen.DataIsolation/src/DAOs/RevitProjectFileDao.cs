/*
 * Keeps a list of project-file records as ProjectFile elements under a ProjectFiles element in one
 * XML file, reading and writing through an injected XML service. GetRevitProjectFiles turns each
 * element into a DTO, sorted by FileName. The add, edit and delete methods each load the document,
 * change it in memory and save it back. Edit and delete find a record by its GUID attribute, and
 * when several share a GUID only the first is touched.
 */
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace GarbeRen.DataIsolation.DAOs
{
    public class RevitProjectFileDao : IRevitProjectFileDao
    {
        private readonly string garberenXmlPath;
        private readonly IGarbeRenXmlService garbeRenXmlService;

        public string getDatabaseIdentifier()
        {
            return this.garberenXmlPath;
        }

        public IList<RevitProjectFileDto> GetRevitProjectFiles()
        {
            var itemsList = new List<RevitProjectFileDto>();
            // Reading, editing and deleting pass false to the root check, while adding passes
            // true. When the check fails here, an empty list comes back.
            if (!this.garbeRenXmlService.ValRootElem(this.garberenXmlPath, "ProjectFiles", false))
            {
                return itemsList;
            }
            var xdoc = this.garbeRenXmlService.GetXdoc(this.garberenXmlPath);
            // sort by file name
            var projectFiles = xdoc.Root.Element("ProjectFiles").Elements().OrderBy(xelem => xelem.Attribute("FileName")?.Value);
            if (!projectFiles.Any()) return itemsList;
            foreach (var projectFile in projectFiles)
            {
                var dontMirror = false;
                if (projectFile.Attribute("DontMirror") != null)
                {
                    // Unlike the settings reader, bool.Parse throws FormatException for text other
                    // than true or false (any case), so one malformed DontMirror stops the whole
                    // read.
                    dontMirror = bool.Parse(projectFile.Attribute("DontMirror")?.Value);
                }
                // Arguments are positional and must follow the DTO constructor's order; absent
                // attributes pass null.
                var projectFileDto = new RevitProjectFileDto(
                    projectFile.Attribute("SolveOrder")?.Value,
                    projectFile.Attribute("FileName")?.Value,
                    projectFile.Attribute("SolvedFileName")?.Value,
                    projectFile.Attribute("Rule")?.Value,
                    dontMirror,
                    projectFile.Attribute("GUID")?.Value
                    );
                if (projectFile.Attribute("ProjectId") != null)
                {
                    projectFileDto.ProjectId = projectFile.Attribute("ProjectId")?.Value;
                }
                if (projectFile.Attribute("FolderId") != null)
                {
                    projectFileDto.FolderId = projectFile.Attribute("FolderId")?.Value;
                }
                if (projectFile.Attribute("RevitProjectGuid") != null)
                {
                    projectFileDto.RevitProjectGuid = projectFile.Attribute("RevitProjectGuid")?.Value;
                }
                if (projectFile.Attribute("RevitModelGuid") != null)
                {
                    projectFileDto.RevitModelGuid = projectFile.Attribute("RevitModelGuid")?.Value;
                }
                // Example: a Rule of "Width>10" gives the tool tip "Solve If : Width>10". An empty
                // or absent rule leaves ToolTip unset.
                if (!string.IsNullOrEmpty(projectFileDto.Rule))
                {
                    projectFileDto.ToolTip = "Solve If : " + projectFileDto.Rule;
                }
                itemsList.Add(projectFileDto);
            }
            return itemsList;
        }

        /// <summary>
        /// Appends a new element without checking for an existing GUID. Adding the same GUID twice
        /// leaves two records, and edit and delete reach only the first.
        /// </summary>
        public void AddProjectFile(RevitProjectFileDto rpf)
        {
            if (!this.garbeRenXmlService.ValRootElem(this.garberenXmlPath, "ProjectFiles", true))
            {
                return;
            }

            var xdoc = this.garbeRenXmlService.GetXdoc(this.garberenXmlPath);

            var projectFileElem = new XElement("ProjectFile");

            // XAttribute rejects null values, so every one of these ten values must be non-null,
            // or the add throws before anything is saved.
            projectFileElem.Add(new XAttribute("SolveOrder", rpf.SolveOrder));
            projectFileElem.Add(new XAttribute("FileName", rpf.FileName));
            projectFileElem.Add(new XAttribute("SolvedFileName", rpf.SolvedFileName));
            projectFileElem.Add(new XAttribute("Rule", rpf.Rule));
            projectFileElem.Add(new XAttribute("DontMirror", rpf.DontMirror));
            projectFileElem.Add(new XAttribute("GUID", rpf.GUID));

            //add the project and model identifier xml tags here
            projectFileElem.Add(new XAttribute("ProjectId", rpf.ProjectId));
            projectFileElem.Add(new XAttribute("FolderId", rpf.FolderId));
            projectFileElem.Add(new XAttribute("RevitProjectGuid", rpf.RevitProjectGuid));
            projectFileElem.Add(new XAttribute("RevitModelGuid", rpf.RevitModelGuid));

            xdoc.Root.Element("ProjectFiles").Add(projectFileElem);

            this.garbeRenXmlService.SaveXdoc(xdoc, this.garberenXmlPath);
        }

        public void EditProjectFile(RevitProjectFileDto rpf, string id)
        {
            if (!this.garbeRenXmlService.ValRootElem(this.garberenXmlPath, "ProjectFiles", false))
            {
                return;
            }

            var xdoc = this.garbeRenXmlService.GetXdoc(this.garberenXmlPath);
            // The explicit string cast gives null for an element without GUID, so such elements
            // never match a non-null id.
            var projectFiles = xdoc.Root.Element("ProjectFiles").Elements().Where(xelem => (string)xelem.Attribute("GUID") == id).ToList();

            if (projectFiles.Count < 1) return;

            var projectFile = projectFiles[0];

            // SetAttributeValue removes the attribute when given null, so a null value here
            // deletes that attribute. GUID is never rewritten, so the record keeps its key.
            projectFile.SetAttributeValue("SolveOrder", rpf.SolveOrder);
            projectFile.SetAttributeValue("FileName", rpf.FileName);
            projectFile.SetAttributeValue("SolvedFileName", rpf.SolvedFileName);
            projectFile.SetAttributeValue("Rule", rpf.Rule);
            // When the attribute is absent, a new XAttribute is added, which needs a non-null
            // value. When it is present, SetAttributeValue replaces it, or removes it if the value
            // is null.
            if (projectFile.Attribute("DontMirror") == null)
                projectFile.Add(new XAttribute("DontMirror", rpf.DontMirror));
            else
                projectFile.SetAttributeValue("DontMirror", rpf.DontMirror);

            //add the project and model identifier xml tags here
            if (projectFile.Attribute("ProjectId") == null)
                projectFile.Add(new XAttribute("ProjectId", rpf.ProjectId));
            else
                projectFile.SetAttributeValue("ProjectId", rpf.ProjectId);
            if (projectFile.Attribute("FolderId") == null)
                projectFile.Add(new XAttribute("FolderId", rpf.FolderId));
            else
                projectFile.SetAttributeValue("FolderId", rpf.FolderId);
            if (projectFile.Attribute("RevitProjectGuid") == null)
                projectFile.Add(new XAttribute("RevitProjectGuid", rpf.RevitProjectGuid));
            else
                projectFile.SetAttributeValue("RevitProjectGuid", rpf.RevitProjectGuid);
            if (projectFile.Attribute("RevitModelGuid") == null)
                projectFile.Add(new XAttribute("RevitModelGuid", rpf.RevitModelGuid));
            else
                projectFile.SetAttributeValue("RevitModelGuid", rpf.RevitModelGuid);

            this.garbeRenXmlService.SaveXdoc(xdoc, this.garberenXmlPath);
        }

        public void DeleteProjectFile(RevitProjectFileDto rpf)
        {
            if (!this.garbeRenXmlService.ValRootElem(this.garberenXmlPath, "ProjectFiles", false))
            {
                return;
            }

            var xdoc = this.garbeRenXmlService.GetXdoc(this.garberenXmlPath);
            // Only rpf.GUID picks the element; the DTO's other fields play no part in what is
            // removed.
            var projectFiles = xdoc.Root.Element("ProjectFiles").Elements().Where(xelem => (string)xelem.Attribute("GUID") == rpf.GUID).ToList();

            if (projectFiles.Count < 1) return;

            projectFiles[0].Remove(); // get the first element and remove it from the xdoc

            this.garbeRenXmlService.SaveXdoc(xdoc, this.garberenXmlPath);
        }

        /// <summary>
        /// Both arguments are required; a null one throws ArgumentNullException at construction.
        /// </summary>
        public RevitProjectFileDao(string garberensXmlPath, IGarbeRenXmlService garbeRenXmlService)
        {
            this.garberenXmlPath = garberensXmlPath ?? throw new ArgumentNullException(nameof(garberensXmlPath), "GarberensXmlPath cannot be null.");
            this.garbeRenXmlService = garbeRenXmlService ?? throw new ArgumentNullException(nameof(garbeRenXmlService), "GarbeRenXmlService cannot be null.");
        }
    }
}
