/*
 * Writes and reads a job description XML file at the path given to the constructor. Its
 * GarbeRenJob root holds job attributes, an Output section, an Options list and a ProjectDetails
 * section. CreateJobXml builds the whole document and overwrites the file, and GetJob reads it
 * back into a SolveLotDto. Project details are written in one of two layouts chosen by
 * IsRevitProject: ProjectFile elements per file for Revit, or flat Detail elements from the first
 * file otherwise. GetJob accepts both layouts. GetProjectDetailsFiles separately builds details
 * from the Details categories of a project XML file.
 */
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace GarbeRen.DataIsolation.DAOs
{
    public class SolveLotDao : ISolveLotDao, IDataAccessObject
    {
        /// <summary>
        /// Both the save target of CreateJobXml and the load source of GetJob.
        /// </summary>
        private readonly string XmlPath;

        public string getDatabaseIdentifier()
        {
            return XmlPath;
        }

        /// <summary>
        /// Returns at most one item, named after the file, whose categories are sorted by their
        /// Name attribute. Each child element of a Details element becomes an entry, whatever that
        /// child's element name is.
        /// </summary>
        public ObservableCollection<ProjectDetailsFileDto> GetProjectDetailsFiles(FileInfo fiApj)
        {
            var data = new ObservableCollection<ProjectDetailsFileDto>();

            var pdfNew = new ProjectDetailsFileDto()
            {
                FileName = fiApj.Name
            };

            var xDoc = XDocument.Load(fiApj.FullName);

            // With the default string ordering, a category whose Name attribute is missing sorts
            // first as null.
            var xDetailsCategories = xDoc.Element("Project").Elements("Details").OrderBy(xelem => (string)xelem.Attribute("Name"));

            foreach (XElement xDetailsCategory in xDetailsCategories)
            {
                var dtoDetailsCategory = new ProjectDetailsCategoryDto()
                {
                    Name = (string)xDetailsCategory.Attribute("Name")
                };

                foreach (XElement xDetail in xDetailsCategory.Elements())
                {
                    dtoDetailsCategory.Entries.Add(new ProjectDetailsEntryDto()
                    {
                        Name = (string)xDetail.Attribute("Name"),
                        Value = (string)xDetail.Attribute("Value")
                    });
                }

                pdfNew.ProjectDetails.Add(dtoDetailsCategory);
            }

            // A file with no Details elements yields an empty collection instead of an item with
            // no categories.
            if (pdfNew.ProjectDetails.Count > 0)
            {
                data.Add(pdfNew);
            }

            return data;
        }

        /// <summary>
        /// Builds a new document each time and overwrites any existing file at XmlPath.
        /// </summary>
        public void CreateJobXml(SolveLotDto solveLot)
        {
            var doc = new XDocument(new XDeclaration("1.0", null, null));

            var xjob = new XElement("GarbeRenJob");
            xjob.Add(new XAttribute("JobId", solveLot.JobId));

            xjob.Add(new XAttribute("JobName", solveLot.JobName));
            xjob.Add(new XAttribute("JobNumber", solveLot.JobNumber));
            xjob.Add(new XAttribute("JobType", solveLot.JobType));
            // These four export flags are written only for Revit projects. GetJob reads each as
            // bool? defaulting to false, so a non-Revit file reads them back as false.
            if (solveLot.IsRevitProject)
                xjob.Add(new XAttribute("ExportFBX", solveLot.ExportFBX));
            if (solveLot.IsRevitProject)
                xjob.Add(new XAttribute("ExportIFC", solveLot.ExportIFC));
            if (solveLot.IsRevitProject)
                xjob.Add(new XAttribute("ExportXray", solveLot.ExportXray));
            if (solveLot.IsRevitProject)
                xjob.Add(new XAttribute("CloudModel", solveLot.CloudModel));
            // Always written, because GetJob reads MirrorPlan with a non-nullable bool cast that
            // requires it.
            xjob.Add(new XAttribute("MirrorPlan", solveLot.Mirror));
            xjob.Add(new XAttribute("CollectDetails", solveLot.CollectDetails));

            var xOutput = new XElement("Output");
            xOutput.Add(new XElement("Name", solveLot.OutputName));
            xOutput.Add(new XElement("Location", solveLot.OutputLocation));
            xOutput.Add(new XElement("DWF", solveLot.OutputDWF));
            xOutput.Add(new XElement("DWFx", solveLot.OutputDWFx));
            xOutput.Add(new XElement("PDF", solveLot.OutputPDF));
            // Stores the folder holding GarbeRenFile. For example, C:\jobs\A\garberen.xml becomes
            // C:\jobs\A. The Replace is case-sensitive, so a name written as GARBEREN.XML is left
            // in place.
            xOutput.Add(new XElement("PullLocation", solveLot.GarbeRenFile.Replace(Path.DirectorySeparatorChar + "garberen.xml", "")));

            xjob.Add(xOutput);

            var xOptions = new XElement("Options");
            // Each option becomes its own Option element, in list order.
            foreach (string option in solveLot.Options)
            {
                xOptions.Add(new XElement("Option", option));
            }
            xjob.Add(xOptions);

            var xProjectDetails = CreateProjectDetailsXml(solveLot);
            xjob.Add(xProjectDetails);

            doc.Add(xjob);
            doc.Save(XmlPath);
        }

        /// <summary>
        /// IsRevitProject is taken from the argument, not from the file. Absent Output, Options or
        /// ProjectDetails sections leave the DTO's defaults in place.
        /// </summary>
        public SolveLotDto GetJob(bool isRevit)
        {
            var doc = XDocument.Load(XmlPath);
            var xjob = doc.Element("GarbeRenJob");

            // Missing string attributes become null, and missing export flags become false.
            // MirrorPlan must be present, because the explicit bool conversion throws
            // ArgumentNullException on a missing attribute.
            var solveLot = new SolveLotDto()
            {
                JobId = (string)xjob.Attribute("JobId"),
                JobName = (string)xjob.Attribute("JobName"),
                JobNumber = (string)xjob.Attribute("JobNumber"),
                JobType = (string)xjob.Attribute("JobType"),
                ExportFBX = ((bool?)xjob.Attribute("ExportFBX")).GetValueOrDefault(),
                ExportIFC = ((bool?)xjob.Attribute("ExportIFC")).GetValueOrDefault(),
                ExportXray = ((bool?)xjob.Attribute("ExportXray")).GetValueOrDefault(),
                CloudModel = ((bool?)xjob.Attribute("CloudModel")).GetValueOrDefault(),
                Mirror = (bool)xjob.Attribute("MirrorPlan"),
                CollectDetails = ((bool?)xjob.Attribute("CollectDetails")).GetValueOrDefault()
            };

            solveLot.IsRevitProject = isRevit;

            var xOutput = xjob.Element("Output");
            if (xOutput != null)
            {
                solveLot.OutputName = (string)xOutput.Element("Name");
                solveLot.OutputLocation = (string)xOutput.Element("Location");
                solveLot.OutputDWF = (string)xOutput.Element("DWF");
                solveLot.OutputDWFx = (string)xOutput.Element("DWFx");
                solveLot.OutputPDF = (string)xOutput.Element("PDF");
                var pullLoc = (string)xOutput.Element("PullLocation");
                // Rebuilds the path that CreateJobXml stripped by appending a backslash and
                // garberen.xml. GarbeRenFile is left unset when there is no PullLocation.
                if (pullLoc != null)
                {
                    solveLot.GarbeRenFile = pullLoc + @"\garberen.xml";
                }
            }

            var xOptions = xjob.Element("Options");
            if (xOptions != null)
            {
                foreach (XElement xOption in xOptions.Elements("Option"))
                {
                    solveLot.Options.Add((string)xOption);
                }
            }

            XElement xProjectDetails = xjob.Element("ProjectDetails");
            if (xProjectDetails != null)
            {
                // Check if it's the new format with ProjectFile elements
                IEnumerable<XElement> xProjectFiles = xProjectDetails.Elements("ProjectFile");
                if (xProjectFiles.Any())
                {
                    foreach (XElement xProjectFile in xProjectFiles)
                    {
                        // A ProjectFile without a FileName attribute gets an empty name.
                        var pdf = new ProjectDetailsFileDto()
                        {
                            FileName = (string)xProjectFile.Attribute("FileName") ?? string.Empty
                        };

                        var xDetails = xProjectFile.Elements("Detail");
                        if (xDetails != null)
                        {
                            foreach (XElement xDetail in xDetails)
                            {
                                AddDetailToProjectDetailsFile(pdf, xDetail);
                            }
                        }

                        solveLot.ProjectDetailsFiles.Add(pdf);
                    }
                }
                else // Old format
                {
                    // The flat layout holds details for one file only, so all of them go into a
                    // single item with the DTO's default FileName. No item is added when there are
                    // no Detail elements.
                    IEnumerable<XElement> xDetails = xProjectDetails.Elements("Detail");
                    if (xDetails.Any())
                    {
                        var pdf = new ProjectDetailsFileDto();

                        foreach (XElement xDetail in xDetails)
                        {
                            AddDetailToProjectDetailsFile(pdf, xDetail);
                        }

                        solveLot.ProjectDetailsFiles.Add(pdf);
                    }
                }
            }

            return solveLot;
        }

        /// <summary>
        /// Groups one Detail element into its category, matched by exact, case-sensitive name. A
        /// category is created on its first sighting, so categories keep the order in which they
        /// first appear. A detail with no Category or Name is skipped, and a missing Value becomes
        /// an empty string.
        /// </summary>
        private void AddDetailToProjectDetailsFile(ProjectDetailsFileDto pdf, XElement xDetail)
        {
            if (xDetail == null) return;

            string categoryName = (string)xDetail.Attribute("Category");
            string name = (string)xDetail.Attribute("Name");
            string value = (string)xDetail.Attribute("Value");

            if (categoryName == null || name == null) return;

            var pdc = pdf.ProjectDetails.FirstOrDefault(c => c.Name == categoryName);
            if (pdc == null)
            {
                pdc = new ProjectDetailsCategoryDto() { Name = categoryName };
                pdf.ProjectDetails.Add(pdc);
            }

            pdc.Entries.Add(new ProjectDetailsEntryDto() { Name = name, Value = value ?? string.Empty });
        }

        /// <summary>
        /// Always returns a ProjectDetails element, which is empty when there are no details to
        /// write.
        /// </summary>
        private XElement CreateProjectDetailsXml(SolveLotDto solveLot)
        {
            var xProjectDetails = new XElement("ProjectDetails");

            if (solveLot.IsRevitProject)
            {
                AddRevitProjectFiles(xProjectDetails, solveLot);
            }
            else
            {
                AddNonRevitProjectDetails(xProjectDetails, solveLot);
            }

            return xProjectDetails;
        }

        private void AddRevitProjectFiles(XElement xProjectDetails, SolveLotDto solveLot)
        {
            foreach (var projDetail in solveLot.ProjectDetailsFiles)
            {
                var xProjectFile = new XElement("ProjectFile");
                // XAttribute rejects a null value, so a null FileName throws here and the file is
                // not saved.
                xProjectFile.Add(new XAttribute("FileName", projDetail.FileName));

                foreach (var pdc in projDetail.ProjectDetails)
                {
                    AddProjectDetailsEntries(xProjectFile, pdc);
                }

                xProjectDetails.Add(xProjectFile);
            }
        }

        /// <summary>
        /// Writes only the first file's details, flat and without a FileName, matching the layout
        /// that GetJob reads into one unnamed item. Any further files are not written.
        /// </summary>
        private void AddNonRevitProjectDetails(XElement xProjectDetails, SolveLotDto solveLot)
        {
            if (solveLot.ProjectDetailsFiles.Count > 0)
            {
                var projDetail = solveLot.ProjectDetailsFiles[0];
                foreach (var pdc in projDetail.ProjectDetails)
                {
                    AddProjectDetailsEntries(xProjectDetails, pdc);
                }
            }
        }

        /// <summary>
        /// Each entry becomes a Detail element that repeats its category name, and GetJob regroups
        /// details by that Category attribute. A null category or entry name throws from the
        /// XAttribute constructor.
        /// </summary>
        private void AddProjectDetailsEntries(XElement parentElement, ProjectDetailsCategoryDto pdc)
        {
            foreach (var detail in pdc.Entries)
            {
                var xDetail = new XElement("Detail");
                xDetail.Add(new XAttribute("Category", pdc.Name));
                xDetail.Add(new XAttribute("Name", detail.Name));

                // A null Value makes XAttribute throw. The empty catch then leaves the Detail
                // without a Value attribute, which GetJob reads back as an empty string.
                try
                {
                    xDetail.Add(new XAttribute("Value", detail.Value));
                }
                catch (Exception)
                {

                }

                parentElement.Add(xDetail);
            }
        }

        /// <summary>
        /// Stores the path as given; nothing is read or written until a method is called.
        /// </summary>
        public SolveLotDao(string xmlPath)
        {
            XmlPath = xmlPath;
        }
    }
}
