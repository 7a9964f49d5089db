using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Helpers;
using GarbeRen.DataIsolation.Interfaces;
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Xml.Linq;

namespace GarbeRen.DataIsolation.DAOs
{
    /// <summary>
    /// Reads a job summary XML file and combines its output settings, project details and chosen
    /// options, which are looked up in the garberen file.
    /// </summary>
    public class LotJobSummaryDao : ILotJobSummaryDao, IDataAccessObject
    {
        private readonly string garberenXmlPath;

        public delegate OptSelDto GetOptSelDelegate(string xmlPath, OptSelDto optSel, bool includeLinks);
        private readonly GetOptSelDelegate GetOptSel;

        /// <summary>
        /// This constructor keeps a null path as given and looks selected options up through
        /// getOptSel.
        /// </summary>
        public LotJobSummaryDao(string path, GetOptSelDelegate getOptSel)
        {
            this.garberenXmlPath = path;
            this.GetOptSel = getOptSel;
        }

        public LotJobSummaryDto GetLotJobSummary(DispatchNoteDto dn)
        {
            // Defaults come from the dispatch note and stay in place when the summary has no
            // Output values.
            var lotJobSummaryDto = new LotJobSummaryDto();
            lotJobSummaryDto.OutputName = dn.JobName;
            lotJobSummaryDto.OutputLocation = dn.JobDirectory.FullName;

            // Load errors are not caught here and reach the caller.
            XDocument xmlSummary = XDocument.Load(dn.JobFile.FullName);

            //get Output details
            try
            {
                var xmlOutput = xmlSummary.Root.Element("Output");
                if (xmlOutput != null)
                {
                    if (xmlOutput.Element("Name") != null && !string.IsNullOrEmpty(xmlOutput.Element("Name").Value))
                        lotJobSummaryDto.OutputName = xmlOutput.Element("Name").Value; //by default, input name
                    if (xmlOutput.Element("Location") != null && !string.IsNullOrEmpty(xmlOutput.Element("Location").Value))
                        lotJobSummaryDto.OutputLocation = xmlOutput.Element("Location").Value; //by default, input location
                    // Convert.ToBoolean accepts only "True" or "False", ignoring case; any other
                    // text throws.
                    if (xmlOutput.Element("DWF") != null) lotJobSummaryDto.OutputDWF = Convert.ToBoolean(xmlOutput.Element("DWF").Value);
                    if (xmlOutput.Element("DWFx") != null) lotJobSummaryDto.OutputDWFx = Convert.ToBoolean(xmlOutput.Element("DWFx").Value);
                    if (xmlOutput.Element("PDF") != null) lotJobSummaryDto.OutputPDF = Convert.ToBoolean(xmlOutput.Element("PDF").Value);
                }
            }
            catch (Exception)
            {
                // One bad value resets all output settings to the defaults, not just the field
                // that failed.
                lotJobSummaryDto.OutputDWF = false;
                lotJobSummaryDto.OutputDWFx = false;
                lotJobSummaryDto.OutputPDF = false;
                lotJobSummaryDto.OutputName = dn.JobName;
                lotJobSummaryDto.OutputLocation = dn.JobDirectory.FullName;
            }

            //get Project Details
            lotJobSummaryDto.ProjectDetailsSummary = new ObservableCollection<ProjectDetailsFileDto>();
            try
            {
                // Revit summaries group rows under a FileName per file; AutoCAD summaries hold a
                // single flat list of rows.
                if (dn.IsRevitJob) //process "Project Details- FileName" elements for Revit job files
                {
                    foreach (var xFileTmp in xmlSummary.Root.Element("ProjectDetails").Elements())
                    {
                        var pdfd = new ProjectDetailsFileDto();
                        pdfd.FileName = (string)xFileTmp.Attribute("FileName");

                        foreach (var xRow in xFileTmp.Elements())
                        {
                            var catName = (string)xRow.Attribute("Category");

                            //Check if the category already exists for the GarbeRen file so no duplicate headers are drawn when adding info
                            var projectDetailsCats = pdfd.ProjectDetails
                                .Where(pdcTmp => string.Equals(pdcTmp.Name, catName, StringComparison.OrdinalIgnoreCase));
                            ProjectDetailsCategoryDto pdc = null;

                            // Categories are matched ignoring case, so rows from "Site" and "SITE"
                            // are listed together under the first spelling seen.
                            if (projectDetailsCats.Any()) //already exists for GarbeRen file
                            {
                                pdc = projectDetailsCats.First();
                                if (!string.IsNullOrEmpty((string)xRow.Attribute("Value"))) //If there is something to put into the category
                                {
                                    pdc.Entries.Add(new ProjectDetailsEntryDto
                                    {
                                        Name = (string)xRow.Attribute("Name"),
                                        Value = (string)xRow.Attribute("Value")
                                    });
                                }
                            }
                            else //Does not already exist for GarbeRen file
                            {
                                if (!string.IsNullOrEmpty((string)xRow.Attribute("Value"))) //Only bother with this category if Name=Value pairs exists
                                {
                                    pdc = new ProjectDetailsCategoryDto { Name = catName };
                                    pdfd.ProjectDetails.Add(pdc);

                                    pdc.Entries.Add(new ProjectDetailsEntryDto
                                    {
                                        Name = (string)xRow.Attribute("Name"),
                                        Value = (string)xRow.Attribute("Value")
                                    });
                                }
                            }
                        }

                        // Files with no non-empty values are left out of the summary.
                        if (pdfd.ProjectDetails.Count > 0)
                        {
                            lotJobSummaryDto.ProjectDetailsSummary.Add(pdfd);
                        }
                    }
                }
                else //process "Project Info" elements for AutoCAD job files
                {
                    // A failure in either branch is swallowed, leaving the project details filled
                    // only up to the row that failed.
                    var xProjInfoFile = new ProjectDetailsFileDto(); //Only need to do this once as will always be a single list of Project Details

                    foreach (var xRow in xmlSummary.Root.Element("ProjectDetails").Elements())
                    {
                        var catName = (string)xRow.Attribute("Category");

                        //Check if the category already exists for the GarbeRen file so no duplicate headers are drawn when adding info
                        var projectDetailsCats = xProjInfoFile.ProjectDetails
                            .Where(pdcTmp => string.Equals(pdcTmp.Name, catName, StringComparison.OrdinalIgnoreCase));
                        ProjectDetailsCategoryDto pdc = null;

                        if (projectDetailsCats.Any()) //already exists for GarbeRen file
                        {
                            pdc = projectDetailsCats.First();
                            if (!string.IsNullOrEmpty((string)xRow.Attribute("Value"))) //If there is something to put into the category
                            {
                                pdc.Entries.Add(new ProjectDetailsEntryDto
                                {
                                    Name = (string)xRow.Attribute("Name"),
                                    Value = (string)xRow.Attribute("Value")
                                });
                            }
                        }
                        else //Does not already exist for GarbeRen file
                        {
                            if (!string.IsNullOrEmpty((string)xRow.Attribute("Value"))) //Only bother with this category if Name=Value pairs exists
                            {
                                pdc = new ProjectDetailsCategoryDto { Name = catName };
                                xProjInfoFile.ProjectDetails.Add(pdc);

                                pdc.Entries.Add(new ProjectDetailsEntryDto
                                {
                                    Name = (string)xRow.Attribute("Name"),
                                    Value = (string)xRow.Attribute("Value")
                                });
                            }
                        }
                    }

                    if (xProjInfoFile.ProjectDetails.Count > 0)
                    {
                        lotJobSummaryDto.ProjectDetailsSummary.Add(xProjInfoFile);
                    }
                }
            }
            catch (Exception) { }

            //get Selected Options
            lotJobSummaryDto.SelectedOptions = new ObservableCollection<OptSelDto>();
            // Unlike the earlier sections, this is not guarded: a missing Options element throws
            // to the caller.
            foreach (var xOptSel in xmlSummary.Root.Element("Options").Elements())
            {
                // Each stored code is looked up in the garberen file including links; codes that
                // are no longer found come back null and are dropped.
                OptSelDto optSel = GetOptSel(garberenXmlPath, new OptSelDto(xOptSel.Value), true);
                if (optSel != null)
                {
                    lotJobSummaryDto.SelectedOptions.Add(optSel);
                }
            }

            return lotJobSummaryDto;
        }

        public string getDatabaseIdentifier()
        {
            return garberenXmlPath;
        }

        public LotJobSummaryDao(string garberensXmlPath)
        {
            this.garberenXmlPath = garberensXmlPath ?? throw new ArgumentNullException(nameof(garberensXmlPath), "GarberensXmlPath cannot be null.");
            // Selected options are looked up in this garberen file; the lookup only reads, so the
            // new-file defaults given to the service are not used.
            var garbeRenXmlService = new GarbeRenXmlService(10, 10);
            var optionLinkDao = new OptionLinkDao(garberenXmlPath, garbeRenXmlService);
            this.GetOptSel = new OptSelDao(garberenXmlPath, optionLinkDao, new OptGroupDao(garberenXmlPath, optionLinkDao, garbeRenXmlService), garbeRenXmlService).GetOptSel;
        }
    }
}
