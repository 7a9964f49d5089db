/*
 * Stores solve routines as "SolveRoutine" elements under a "SolveRoutines" node of one XML file,
 * where each element holds a routine's fields as attributes and is keyed by its "GUID" attribute.
 * Every operation first asks the XML service whether that node is usable, loads the document
 * through the service, changes the tree in memory and then saves the whole document back. Reading
 * turns each element's attributes back into a DTO.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.DataIsolation.DTOs;


namespace GarbeRen.DataIsolation.DAOs
{
    /// <summary>
    /// The file path and the XML service are fixed at construction, so every call reads and writes
    /// the same file.
    /// </summary>
    public class RevitSolveRoutineDao : IRevitSolveRoutineDao
    {
        private readonly string garberenXmlPath;
        private readonly IGarbeRenXmlService garbeRenXmlService;

        public RevitSolveRoutineDao(string garberensXmlPath, IGarbeRenXmlService garbeRenXmlService)
        {
            // Only null is rejected; an empty path is accepted here.
            garberenXmlPath = garberensXmlPath ?? throw new ArgumentNullException(nameof(garberensXmlPath), "GarberensXmlPath cannot be null.");
            this.garbeRenXmlService = garbeRenXmlService ?? throw new ArgumentNullException(nameof(garbeRenXmlService), "GarbeRenXmlService cannot be null.");
        }

        #region Interface Implementation 

        public void AddSolveRoutine(RevitSolveRoutineDto sr)
        {
            // The check runs with create true here, so adding is the only call that asks
            // for the SolveRoutines node to be brought up to date; if it still fails, the routine
            // is dropped with no error.
            if (!garbeRenXmlService.ValRootElem(garberenXmlPath, "SolveRoutines", create: true)) return;
            XDocument xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);

            XElement xelem = new XElement("SolveRoutine");
            // XAttribute writes doubles and booleans through XmlConvert, which ignores the current
            // culture; a SortOrder of 2.5 is stored as "2.5", which GetSolveRoutines reads back
            // with InvariantCulture.
            xelem.Add(new XAttribute("SortOrder", sr.SortOrder));
            xelem.Add(new XAttribute("SolvePhase", sr.SolvePhase));
            xelem.Add(new XAttribute("RoutineType", sr.RoutineType));
            xelem.Add(new XAttribute("RoutinePath", sr.RoutinePath));
            xelem.Add(new XAttribute("Rule", sr.Rule));
            xelem.Add(new XAttribute("IsEnabled", sr.IsEnabled));
            // The GUID comes from the DTO as given. Nothing here checks for duplicates, and edit
            // and delete act only on the first element that matches.
            xelem.Add(new XAttribute("GUID", sr.GUID));

            xdoc.Root.Element("SolveRoutines").Add(xelem);
            garbeRenXmlService.SaveXdoc(xdoc, garberenXmlPath);
        }

        public void DeleteSolveRoutine(RevitSolveRoutineDto sr)
        {
            if (!garbeRenXmlService.ValRootElem(garberenXmlPath, "SolveRoutines", create: false)) return;
            XDocument xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);
            // Casting a missing attribute to string gives null, so an element without a GUID is
            // matched only when sr.GUID is also null.
            List<XElement> xeleml = xdoc.Root.Element("SolveRoutines").Elements().Where(xelem => (string)xelem.Attribute("GUID") == sr.GUID).ToList();
            if (xeleml.Count < 1) return;
            // Only the first match is removed, so any later element with the same GUID stays in
            // the file.
            xeleml[0].Remove();
            garbeRenXmlService.SaveXdoc(xdoc, garberenXmlPath);
        }

        /// <summary>
        /// The element is found by id, not by sr.GUID, and its GUID attribute is left unchanged.
        /// </summary>
        public void EditSolveRoutine(RevitSolveRoutineDto sr, string id)
        {
            if (!garbeRenXmlService.ValRootElem(garberenXmlPath, "SolveRoutines", create: false)) return;
            XDocument xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);
            List<XElement> xeleml = xdoc.Root.Element("SolveRoutines").Elements().Where(xelem => (string)xelem.Attribute("GUID") == id).ToList();
            if (xeleml.Count < 1) return;

            XElement xelem = xeleml[0];
            // Each of these attributes must already exist on the element, as AddSolveRoutine
            // writes them, because Attribute returns null when one is missing.
            xelem.Attribute("SortOrder").SetValue(sr.SortOrder);
            xelem.Attribute("SolvePhase").SetValue(sr.SolvePhase);
            xelem.Attribute("RoutineType").SetValue(sr.RoutineType);
            xelem.Attribute("RoutinePath").SetValue(sr.RoutinePath);
            xelem.Attribute("Rule").SetValue(sr.Rule);
            xelem.Attribute("IsEnabled").SetValue(sr.IsEnabled);

            garbeRenXmlService.SaveXdoc(xdoc, garberenXmlPath);
        }

        public string getDatabaseIdentifier()
        {
            return garberenXmlPath;
        }

        public IList<RevitSolveRoutineDto> GetSolveRoutines()
        {
            List<RevitSolveRoutineDto> srl = new List<RevitSolveRoutineDto>();
            if (!garbeRenXmlService.ValRootElem(garberenXmlPath, "SolveRoutines", create: false)) return srl;

            XDocument xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);
            var xelems = xdoc.Root.Element("SolveRoutines").Elements();
            if (!xelems.Any()) return srl;

            foreach (var xelem in xelems)
            {
                // A missing attribute or unparsable text throws here and aborts the whole read.
                // IsEnabled accepts "true" or "True" because Boolean.Parse ignores case.
                RevitSolveRoutineDto sr = new RevitSolveRoutineDto
                {
                    SortOrder = Double.Parse(xelem.Attribute("SortOrder").Value, System.Globalization.CultureInfo.InvariantCulture),
                    SolvePhase = Int32.Parse(xelem.Attribute("SolvePhase").Value),
                    RoutineType = Int32.Parse(xelem.Attribute("RoutineType").Value),
                    RoutinePath = xelem.Attribute("RoutinePath").Value,
                    Rule = xelem.Attribute("Rule").Value,
                    IsEnabled = Boolean.Parse(xelem.Attribute("IsEnabled").Value),
                    GUID = xelem.Attribute("GUID").Value
                };
                srl.Add(sr);
            }
            return srl;
        }

        #endregion 

    }
}
