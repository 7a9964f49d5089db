/*
 * Stores per-drawing option data in an XML file whose path is fixed at construction. A Drawings
 * element holds one Drawing element per path, and each Drawing has an OptSels list of option codes
 * and an OptSets list of coded groups of those codes. Each method except getDatabaseIdentifier
 * first checks the Drawings root with ValRootElem, then loads the document through the injected
 * XML service and reads or edits the tree in memory; the writers then save the whole document
 * back. The add methods pass create true to that check, while the readers and replacers pass
 * false. No XDocument is kept between calls, so each call works on the file as last saved.
 */
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Xml.Linq;

namespace GarbeRen.DataIsolation.DAOs
{
    public class DrawingPathDao : IDrawingPathDao
    {
        readonly string garberenXmlPath;
        readonly IGarbeRenXmlService garbeRenXmlService;

        public DrawingPathDao(string garberensXmlPath, IGarbeRenXmlService garbeRenXmlService)
        {
            this.garberenXmlPath = garberensXmlPath ?? throw new ArgumentNullException(nameof(garberensXmlPath), "GarberensXmlPath cannot be null.");
            this.garbeRenXmlService = garbeRenXmlService ?? throw new ArgumentNullException(nameof(garbeRenXmlService), "GarbeRenXmlService cannot be null.");
        }

        /// <summary>
        /// Appends a Drawing whose Path and DisplayName are both dwgPath, with empty OptSels and
        /// OptSets. No existing entry is checked, so two calls for one path leave two Drawing
        /// elements, and the lookups below only use the first match.
        /// </summary>
        public bool AddDwg(string dwgPath)
        {
            if (!garbeRenXmlService.ValRootElem(garberenXmlPath, "Drawings", true))
                return false;

            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenXmlPath);

            XElement newDwg = new XElement("Drawing");
            newDwg.Add(new XAttribute("Path", dwgPath));
            newDwg.Add(new XAttribute("DisplayName", dwgPath));
            newDwg.Add(new XElement("OptSels"));
            newDwg.Add(new XElement("OptSets"));

            xDoc.Root.Element("Drawings").Add(newDwg);
            garbeRenXmlService.SaveXdoc(xDoc, garberenXmlPath);
            return true;
        }

        /// <summary>
        /// Creates a new option set from optSels and stores it under the first Drawing whose Path
        /// matches. It returns a DTO carrying the same fresh code. Returns null without saving when
        /// the root check fails or no Drawing matches.
        /// </summary>
        public OptSetDto AddDwgOptSet(string dwgPath, IList<OptSelDto> optSels)
        {
            if (optSels == null)
            {
                throw new ArgumentNullException(nameof(optSels), "OptSels cannot be null.");
            }
            if (!garbeRenXmlService.ValRootElem(garberenXmlPath, "Drawings", create: true))
                return null;

            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenXmlPath);
            // This lookup ignores case, while the other lookups in this class compare Path
            // exactly. So "A.dwg" finds a Drawing stored as "a.dwg" here but not in GetDwgOptSets
            // or SaveDwgOptSets.
            List<XElement> dwgs = xDoc.Root.Element("Drawings").Elements("Drawing").Where(xelem => string.Equals((string)xelem.Attribute("Path"), dwgPath, StringComparison.OrdinalIgnoreCase)).ToList();
            if (dwgs.Count < 1)
            {
                return null;
            }

            XElement dwg = dwgs[0];

            // A Drawing without an OptSets child gets one created and attached before the new set
            // is added, so the set always has a container.
            List<XElement> optSets = dwg.Elements().Where(xDwgXelem => xDwgXelem.Name == "OptSets").ToList();
            XElement optionSets;
            if (optSets.Count > 0)
            {
                optionSets = optSets[0];
            }
            else
            {
                optionSets = new XElement("OptSets");
                dwg.Add(optionSets);
            }

            // The code is a new GUID string, so each call adds a distinct set even when the same
            // selections are passed again.
            string optSetCode = Guid.NewGuid().ToString();
            XElement newOptSet = new XElement("OptSet");
            newOptSet.Add(new XAttribute("Code", optSetCode));

            XElement xOptSels = new XElement("OptSels");
            foreach (var optSel in optSels)
            {
                XElement xOptSel = new XElement("OptSel");
                // Only each selection's Code is written to the file.
                xOptSel.Value = optSel.Code;
                xOptSels.Add(xOptSel);
            }
            newOptSet.Add(xOptSels);

            optionSets.Add(newOptSet);
            garbeRenXmlService.SaveXdoc(xDoc, garberenXmlPath);

            // The returned DTO holds the caller's own OptSelDto objects; it is not rebuilt from
            // the saved XML.
            OptSetDto optSetDto = new OptSetDto() { Code = optSetCode };
            foreach (var optSelDto in optSels)
            {
                optSetDto.OptSels.Add(optSelDto);
            }
            return optSetDto;
        }

        public string getDatabaseIdentifier()
        {
            return garberenXmlPath;
        }

        /// <summary>
        /// Reads the OptSel codes of the first Drawing whose Path equals dwgPath exactly. Null
        /// means the root check failed, nothing matched, or reading failed. A Drawing with an empty
        /// OptSels gives an empty list.
        /// </summary>
        public IList<OptSelDto> GetDwgOptSels(string dwgPath)
        {
            if (!garbeRenXmlService.ValRootElem(garberenXmlPath, "Drawings", create: false))
                return null;

            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenXmlPath);
            List<XElement> dwgs = xDoc.Root.Element("Drawings").Elements("Drawing").Where(xelem => (string)xelem.Attribute("Path") == dwgPath).ToList();
            if (dwgs.Count > 0)
            {
                List<OptSelDto> lstOptSelsDtos = new List<OptSelDto>();
                XElement foundDwg = dwgs[0];
                try
                {
                    // A Drawing without OptSels makes Element return null, so the loop throws, and
                    // the catch below turns that into a null result.
                    XElement optSels = foundDwg.Element("OptSels");
                    foreach (XElement xOpSel in optSels.Elements())
                    {
                        OptSelDto oDto = new OptSelDto(xOpSel.Value);
                        lstOptSelsDtos.Add(oDto);
                    }
                    return lstOptSelsDtos;
                }
                catch (Exception)
                {
                    return null;
                }
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Rebuilds every OptSet of the first exactly matching Drawing into a DTO with its Code and
        /// selection codes, in document order. Returns null when the root check fails or no Drawing
        /// matches.
        /// </summary>
        public IList<OptSetDto> GetDwgOptSets(string dwgPath)
        {
            if (!garbeRenXmlService.ValRootElem(garberenXmlPath, "Drawings", create: false))
                return null;

            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenXmlPath);
            List<XElement> dwgs = xDoc.Root.Element("Drawings").Elements("Drawing").Where(xelem => (string)xelem.Attribute("Path") == dwgPath).ToList();
            if (dwgs.Count > 0)
            {
                ObservableCollection<OptSetDto> optSetDtos = new ObservableCollection<OptSetDto>();
                XElement foundDwg = dwgs[0];
                XElement optSets = foundDwg.Element("OptSets");
                foreach (XElement xOptSet in optSets.Elements())
                {
                    var optSetDto = new OptSetDto();
                    // A missing Code attribute casts to null, so the DTO gets a null Code rather
                    // than an error.
                    optSetDto.Code = (string)xOptSet.Attribute("Code");
                    XElement xOptSels = xOptSet.Element("OptSels");
                    foreach (XElement xOptSel in xOptSels.Elements())
                    {
                        optSetDto.OptSels.Add(new OptSelDto(xOptSel.Value));
                    }

                    optSetDtos.Add(optSetDto);
                }

                return optSetDtos;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Replaces the OptSels children of the first exactly matching Drawing with one OptSel per
        /// DTO code, then saves. Returns false without saving when the root check fails or no
        /// Drawing matches.
        /// </summary>
        public bool SaveDwgOptSels(string dwgPath, IList<OptSelDto> optSels)
        {
            if (!garbeRenXmlService.ValRootElem(garberenXmlPath, "Drawings", create: false))
                return false;

            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenXmlPath);
            List<XElement> dwgs = xDoc.Root.Element("Drawings").Elements("Drawing").Where(xelem => (string)xelem.Attribute("Path") == dwgPath).ToList();
            if (dwgs.Count > 0)
            {
                XElement foundDwg = dwgs[0];

                XElement xOptSels;
                try
                {
                    xOptSels = foundDwg.Element("OptSels");
                    if (xOptSels != null)
                    {
                        // RemoveAll clears the element's children and attributes but keeps the
                        // element in place, so its position among the Drawing's children is
                        // unchanged.
                        xOptSels.RemoveAll();
                    }
                    else
                    {
                        xOptSels = new XElement("OptSels");
                        foundDwg.Add(xOptSels);
                    }
                }
                catch (Exception)
                {
                    xOptSels = new XElement("OptSels");
                    foundDwg.Add(xOptSels);
                }

                foreach (OptSelDto optSelDto in optSels)
                {
                    xOptSels.Add(new XElement("OptSel", optSelDto.Code));
                }

                garbeRenXmlService.SaveXdoc(xDoc, garberenXmlPath);
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Replaces all stored option sets of the first exactly matching Drawing with the given
        /// ones, keeping each set's Code as passed in. Unlike AddDwgOptSet, it generates no codes.
        /// </summary>
        public bool SaveDwgOptSets(string dwgPath, IList<OptSetDto> optSets)
        {
            if (optSets == null)
            {
                throw new ArgumentNullException(nameof(optSets), "OptSets cannot be null.");
            }

            if (!garbeRenXmlService.ValRootElem(garberenXmlPath, "Drawings", create: false))
                return false;

            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenXmlPath);
            List<XElement> dwgs = xDoc.Root.Element("Drawings").Elements("Drawing").Where(xelem => (string)xelem.Attribute("Path") == dwgPath).ToList();
            if (dwgs.Count > 0)
            {
                var foundDwg = dwgs[0];
                XElement xOptSets;

                try
                {
                    xOptSets = foundDwg.Element("OptSets");
                    // When OptSets is missing, Element returns null and RemoveAll throws
                    // NullReferenceException. The catch then appends a fresh OptSets, so both
                    // paths reach the loop with an empty container.
                    xOptSets.RemoveAll();
                }
                catch (Exception)
                {
                    xOptSets = new XElement("OptSets");
                    foundDwg.Add(xOptSets);
                }

                foreach (OptSetDto optSetDto in optSets)
                {
                    XElement xOptSet = new XElement("OptSet");
                    // A null Code makes the XAttribute constructor throw ArgumentNullException.
                    // That happens before SaveXdoc runs, so the file is left unchanged.
                    xOptSet.Add(new XAttribute("Code", optSetDto.Code));

                    XElement xOptSels = new XElement("OptSels");
                    foreach (OptSelDto optSelDto in optSetDto.OptSels)
                    {
                        XElement xOptSel = new XElement("OptSel");
                        xOptSel.Value = optSelDto.Code;
                        xOptSels.Add(xOptSel);
                    }
                    xOptSet.Add(xOptSels);

                    xOptSets.Add(xOptSet);
                }
                garbeRenXmlService.SaveXdoc(xDoc, garberenXmlPath);
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Reports whether any Drawing has a Path equal to dwgPath exactly. Also returns false when
        /// the root check fails.
        /// </summary>
        public bool GetDwg(string dwgPath)
        {
            if (!garbeRenXmlService.ValRootElem(garberenXmlPath, "Drawings", create: false))
                return false;

            XDocument xDoc = garbeRenXmlService.GetXdoc(garberenXmlPath);
            var dwgs = xDoc.Root.Element("Drawings").Elements("Drawing").Where(xelem => (string)xelem.Attribute("Path") == dwgPath);
            if (dwgs.Any())
            {
                return true;
            }
            else
            {
                return false;
            }
        }
    }
}
