/*
 * Reads and writes a fixed set of project settings kept as attributes on the root element of the
 * XML document at the path given to the constructor, with all file access going through the
 * injected XML service. Reading parses each attribute leniently, so a missing or unparsable value
 * becomes false, 0 or an empty string. Saving makes sure the file exists, loads it, adds or
 * overwrites each attribute in place and writes the whole document back.
 */
using System;
using GarbeRen.DataIsolation.DTOs;
using System.Xml.Linq;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.Interfaces;

namespace GarbeRen.DataIsolation.DAOs
{
    public class ProjectSettingsDao : IProjectSettingsDao, IDataAccessObject
    {
        public string getDatabaseIdentifier()
        {
            return this.garberenXmlPath;
        }

        #region Constructor

        public ProjectSettingsDao(string garberensXmlPath, IGarbeRenXmlService garbeRenXmlService)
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
        /// Loads the document and delegates to the overload; unlike SaveProjectSettings, it does
        /// not call CreateNewFileIfDontExist first.
        /// </summary>
        public ProjectSettingsDto GetProjectSettings()
        {
            XDocument xdoc = this.garbeRenXmlService.GetXdoc(this.garberenXmlPath);
            return GetProjectSettings(xdoc);
        }

        /// <summary>
        /// Works on any loaded document; xdoc and its Root must not be null, since Root is
        /// dereferenced without a check.
        /// </summary>
        public ProjectSettingsDto GetProjectSettings(XDocument xdoc)
        {
            ProjectSettingsDto ret = new ProjectSettingsDto();

            bool parsedVal;
            // bool.TryParse returns false for a null or unrecognized string, so a missing
            // attribute or text such as "yes" yields false; "true" and "True" both yield true
            // because the match ignores case.
            ret.IsRotatedPlan = bool.TryParse(xdoc.Root.Attribute("IsRotatedPlan")?.Value,
                out parsedVal) && parsedVal;

            double parsedDoubleVal;
            // Parsed with the current culture, the same culture SaveProjectSettings uses when it
            // writes the value with ToString; a missing or unparsable value yields 0.
            ret.CenterLabelMaxObjectExtents = double.TryParse(xdoc.Root.Attribute("CenterLabelMaxObjectExtents")?.Value,
                out parsedDoubleVal) ? parsedDoubleVal : 0;

            ret.GroupLabelsMaxObjectDistance = double.TryParse(xdoc.Root.Attribute("GroupLabelsMaxObjectDistance")?.Value,
                out parsedDoubleVal)
                ? parsedDoubleVal
                : 0;

            ret.IgnoreWarningsWithoutResolutions = bool.TryParse(xdoc.Root.Attribute("IgnoreWarningsWithoutResolutions")?.Value,
                out parsedVal) && parsedVal;

            ret.ExportDrawings = bool.TryParse(xdoc.Root.Attribute("ExportDrawings")?.Value,
                out parsedVal) && parsedVal;

            // Taken as raw text with no parsing; a missing attribute gives an empty string.
            ret.XrayDatabase = xdoc.Root.Attribute("XrayDatabase")?.Value ?? string.Empty;

            ret.ReloadLinkedDrawingsAfterSolve = bool.TryParse(xdoc.Root.Attribute("ReloadLinkedDrawingsAfterSolve")?.Value,
                out parsedVal) && parsedVal;

            return ret;
        }


        #endregion

        #region Save/Edit Methods
        /// <summary>
        /// Always returns true when it completes; failures surface as exceptions. ps must not be
        /// null. CreateNewFileIfDontExist runs before GetXdoc so that there is a document to load.
        /// </summary>
        public bool SaveProjectSettings(ProjectSettingsDto ps)
        {
            this.garbeRenXmlService.CreateNewFileIfDontExist(this.garberenXmlPath);
            XDocument xdoc = this.garbeRenXmlService.GetXdoc(this.garberenXmlPath);

            XAttribute existingAttribute = xdoc.Root.Attribute("IsRotatedPlan");
            if (existingAttribute == null)
            {
                // Passing the bool as an object makes XAttribute write "true" or "false", while
                // the update branch writes "True" or "False" through ToString; GetProjectSettings
                // reads both because bool.TryParse ignores case.
                xdoc.Root.Add(new XAttribute("IsRotatedPlan", ps.IsRotatedPlan));
            }
            else
            {
                existingAttribute.Value = ps.IsRotatedPlan.ToString();
            }

            existingAttribute = xdoc.Root.Attribute("CenterLabelMaxObjectExtents");
            if (existingAttribute == null)
            {
                // The double is turned into text with ToString here rather than handed to
                // XAttribute, so a new attribute and an overwritten one get the same
                // current-culture format that GetProjectSettings parses.
                xdoc.Root.Add(new XAttribute("CenterLabelMaxObjectExtents", ps.CenterLabelMaxObjectExtents.ToString()));
            }
            else
            {
                existingAttribute.Value = ps.CenterLabelMaxObjectExtents.ToString();
            }

            existingAttribute = xdoc.Root.Attribute("GroupLabelsMaxObjectDistance");
            if (existingAttribute == null)
            {
                xdoc.Root.Add(new XAttribute("GroupLabelsMaxObjectDistance", ps.GroupLabelsMaxObjectDistance.ToString()));
            }
            else
            {
                existingAttribute.Value = ps.GroupLabelsMaxObjectDistance.ToString();
            }

            existingAttribute = xdoc.Root.Attribute("IgnoreWarningsWithoutResolutions");
            if (existingAttribute == null)
            {
                xdoc.Root.Add(new XAttribute("IgnoreWarningsWithoutResolutions", ps.IgnoreWarningsWithoutResolutions));
            }
            else
            {
                existingAttribute.Value = ps.IgnoreWarningsWithoutResolutions.ToString();
            }
            
            existingAttribute = xdoc.Root.Attribute("ExportDrawings");
            if (existingAttribute == null)
            {
                xdoc.Root.Add(new XAttribute("ExportDrawings", ps.ExportDrawings));
            }
            else
            {
                existingAttribute.Value = ps.ExportDrawings.ToString();
            }
            
            existingAttribute = xdoc.Root.Attribute("XrayDatabase");
            if (existingAttribute == null)
            {
                // XrayDatabase must be non-null, because both the XAttribute constructor and
                // setting Value throw ArgumentNullException on null.
                xdoc.Root.Add(new XAttribute("XrayDatabase", ps.XrayDatabase));
            }
            else
            {
                existingAttribute.Value = ps.XrayDatabase;
            }
            
            existingAttribute = xdoc.Root.Attribute("ReloadLinkedDrawingsAfterSolve");
            if (existingAttribute == null)
            {
                xdoc.Root.Add(new XAttribute("ReloadLinkedDrawingsAfterSolve", ps.ReloadLinkedDrawingsAfterSolve));
            }
            else
            {
                existingAttribute.Value = ps.ReloadLinkedDrawingsAfterSolve.ToString();
            }
            
            this.garbeRenXmlService.SaveXdoc(xdoc, this.garberenXmlPath);
            return true;
        }

        #endregion

        #endregion

        #region Data Members

        private readonly string garberenXmlPath;
        private readonly IGarbeRenXmlService garbeRenXmlService;

        #endregion

    }
}
