/*
 * Reads and maintains option links, which are entries in a main XML file that each name another
 * XML file (FilePath) plus a Rule string, and loads the option groups and selections those linked
 * files define. The list readers walk the OptionLink elements, load each linked file through
 * GetOptionLink, copy its Rule, and return the links sorted by FilePath. Loaded groups and
 * selections are marked IsLinked and ordered as strings by their Sort or Code attribute. Add, edit
 * and delete change only the main file's OptionLinks section, matching FilePath
 * case-insensitively, and save through the XML service. CreateNewOptionLinkFile writes a fresh
 * linked file with an empty OptGroups section.
 */
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace GarbeRen.DataIsolation.DAOs
{
    /// <summary>
    /// Database accessor for option link items
    /// </summary>
    public class OptionLinkDao : IOptionLinkDao, IDataAccessObject
    {
        // fields
        private readonly string garberenXmlPath;
        private readonly IGarbeRenXmlService garbeRenXmlService;

        public string getDatabaseIdentifier()
        {
            return garberenXmlPath;
        }

        /// <summary>
        /// Reads the link entries from xdoc, but each linked file is still loaded from disk by its
        /// path. The two-argument GetOptionLink uses xdoc only for its null check.
        /// </summary>
        public IList<OptionLinkDto> GetOptionLinks(XDocument xdoc)
        {
            List<OptionLinkDto> optLinks = new List<OptionLinkDto>();

            // A document with no OptionLinks section gives an empty list rather than an error.
            if(!xdoc.Root.Elements().Where(xElem => xElem.Name == "OptionLinks").Any())
            {
                return optLinks;
            }

            IEnumerable<XElement> xOptionLinks = xdoc.Root.Element("OptionLinks").Elements();

            foreach (XElement xOL in xOptionLinks)
            {
                // This overload throws ArgumentNullException if an entry's FilePath is missing or
                // empty, whereas the path-based reader passes it through unchecked.
                OptionLinkDto ol = this.GetOptionLink(xdoc, xOL.Attribute("FilePath")?.Value);
                ol.Rule = xOL.Attribute("Rule")?.Value;
                optLinks.Add(ol);
            }

            // Sorted with the default string comparer on FilePath, so the order does not depend on
            // the order in the file.
            return optLinks.OrderBy(ol => ol.FilePath).ToList();
        }

        /// <summary>
        /// Reads the link entries from the file at path. If its OptionLinks section fails
        /// validation, the result is an empty list.
        /// </summary>
        public IList<OptionLinkDto> GetOptionLinks(string path)
        {
            List<OptionLinkDto> optLinks = new List<OptionLinkDto>();
            XDocument xdoc = this.garbeRenXmlService.GetXdoc(path);

            if (this.garbeRenXmlService.ValRootElem(path, "OptionLinks"))
            {
                IEnumerable<XElement> xOptionLinks = xdoc.Root.Element("OptionLinks").Elements();

                foreach (XElement xOL in xOptionLinks)
                {
                    OptionLinkDto ol = this.GetOptionLink(xOL.Attribute("FilePath")?.Value);
                    ol.Rule = xOL.Attribute("Rule")?.Value;
                    optLinks.Add(ol);
                }
            }

            return optLinks.OrderBy(ol => ol.FilePath).ToList();
        }

        /// <summary>
        /// Rule is left unset here, and the list readers fill it from the link entry. If the linked
        /// file has no OptGroups section, the link is returned with only FilePath set.
        /// </summary>
        public OptionLinkDto GetOptionLink(XDocument xdoc, string path)
        {
            if (xdoc == null)
            {
                throw new ArgumentNullException("xdoc", "XDocument cannot be null.");
            }

            if (String.IsNullOrEmpty(path))
            {
                throw new ArgumentNullException("path", "Path cannot be null or empty.");
            }

            OptionLinkDto ol = new OptionLinkDto();
            ol.FilePath = path;
            XDocument xdocGarberen = this.garbeRenXmlService.GetXdoc(path);

            if (!this.garbeRenXmlService.ValRootElem(path, "OptGroups"))
            {
                return ol;
            }

            // Sort is compared as a string, so "10" sorts before "2". A group without Sort gives
            // null, which the default comparer places first.
            IEnumerable<XElement> xOptGroups =
                from xelem in xdocGarberen.Root.Element("OptGroups").Elements()
                orderby (string)xelem.Attribute("Sort")
                select xelem;

            foreach (XElement xog in xOptGroups)
            {
                OptGroupDto og = this.GetOptGroupFromXmlElement(xog);

                ol.OptGroups.Add(og);
            }

            return ol;
        }

        /// <summary>
        /// MultiSel and RequireSel are required, because Boolean.Parse throws on a missing value.
        /// Code is optional and stays unset when absent.
        /// </summary>
        private OptGroupDto GetOptGroupFromXmlElement(XElement xelem)
        {
            OptGroupDto og = new OptGroupDto(
                xelem.Attribute("Sort")?.Value,
                xelem.Attribute("Name")?.Value,
                xelem.Attribute("Rule")?.Value,
                Boolean.Parse(xelem.Attribute("MultiSel")?.Value),
                Boolean.Parse(xelem.Attribute("RequireSel")?.Value));

            XAttribute code = xelem.Attribute("Code");
            if (code != null)
                og.Code = code.Value;

            og.IsLinked = true;

            // An OptSels child is required, since Element returns null otherwise. Selections are
            // ordered as strings by Code.
            IEnumerable<XElement> xOptSels =
                from xOptSel in xelem.Element("OptSels").Elements()
                orderby (string)xOptSel.Attribute("Code")
                select xOptSel;

            foreach (XElement xSel in xOptSels)
            {
                this.AddOptSelFromXmlElement(xSel, og);
            }

            return og;
        }

        /// <summary>
        /// IsDefault is required, while IncludeAllOptSets and Number are copied only when present.
        /// </summary>
        private void AddOptSelFromXmlElement(XElement xelemSel, OptGroupDto og)
        {
            OptSelDto os = new OptSelDto(
                xelemSel.Attribute("Code")?.Value,
                xelemSel.Attribute("Name")?.Value,
                xelemSel.Attribute("Rule")?.Value,
                xelemSel.Attribute("Abbr")?.Value,
                Boolean.Parse(xelemSel.Attribute("IsDefault")?.Value),
                og);

            os.IsLinked = true;

            XAttribute includeAllOptSets = xelemSel.Attribute("IncludeAllOptSets");
            if (includeAllOptSets != null)
                os.IncludeAllOptSets = Boolean.Parse(includeAllOptSets.Value);

            XAttribute number = xelemSel.Attribute("Number");
            if (number != null)
                os.Number = number.Value;

            // A default is recorded only for groups that require a selection. If several
            // selections are marked default, the last one in Code order wins.
            if (og.RequireSel && os.IsDefault)
                og.DefaultSel = os;

            og.OptSels.Add(os);
        }

        /// <summary>
        /// Same loading as the two-argument overload, but path is not checked, so a null or empty
        /// path goes straight to GetXdoc.
        /// </summary>
        public OptionLinkDto GetOptionLink(string path)
        {
            OptionLinkDto ol = new OptionLinkDto();
            ol.FilePath = path;
            XDocument xdocGarberen = this.garbeRenXmlService.GetXdoc(path);

            if (!this.garbeRenXmlService.ValRootElem(path, "OptGroups"))
            {
                return ol;
            }

            IEnumerable<XElement> xOptGroups =
                from xelem in xdocGarberen.Root.Element("OptGroups").Elements()
                orderby (string)xelem.Attribute("Sort")
                select xelem;

            foreach (XElement xog in xOptGroups)
            {
                OptGroupDto og = this.GetOptGroupFromXmlElement(xog);

                ol.OptGroups.Add(og);
            }

            return ol;
        }

        /// <summary>
        /// Reads links from the main file given at construction.
        /// </summary>
        public IList<OptionLinkDto> GetOptionLinks()
        {
            return this.GetOptionLinks(this.garberenXmlPath);
        }

        /// <summary>
        /// Appends a link entry without checking for an existing entry with the same FilePath. A
        /// null FilePath or Rule makes the XAttribute constructor throw ArgumentNullException.
        /// </summary>
        public bool AddOptionLink(OptionLinkDto optLink)
        {
            this.garbeRenXmlService.CreateNewFileIfDontExist(this.garberenXmlPath);

            // Make sure optionlinks section exists in garberens.xml
            if (!this.garbeRenXmlService.ValRootElem(this.garberenXmlPath, "OptionLinks", true))
            {
                return false;
            }

            XDocument xdocGarberenXml = this.garbeRenXmlService.GetXdoc(this.garberenXmlPath);

            XElement xOptionLinks = xdocGarberenXml.Root.Element("OptionLinks");

            XElement xNewOptionLink = new XElement("OptionLink");
            xNewOptionLink.Add(new XAttribute("FilePath", optLink.FilePath));
            xNewOptionLink.Add(new XAttribute("Rule", optLink.Rule));

            xOptionLinks.Add(xNewOptionLink);

            garbeRenXmlService.SaveXdoc(xdocGarberenXml, this.garberenXmlPath);

            return true;
        }

        /// <summary>
        /// Every entry whose FilePath matches the original case-insensitively is updated. The file
        /// is saved and true returned even when nothing matched.
        /// </summary>
        public bool EditOptionLink(OptionLinkDto olOriginal, OptionLinkDto olNew)
        {
            if (!this.garbeRenXmlService.ValRootElem(this.garberenXmlPath, "OptionLinks"))
            {
                return false;
            }

            XDocument xdocGarberenXml = this.garbeRenXmlService.GetXdoc(this.garberenXmlPath);

            // Get OptionLink element
            List<XElement> olXmlElements = xdocGarberenXml.Root.Element("OptionLinks")
                .Elements("OptionLink")
                .Where(xelem => String.Equals((string)xelem.Attribute("FilePath"), olOriginal.FilePath, StringComparison.OrdinalIgnoreCase)).ToList();

            // Change attribute values
            foreach (XElement xelemOL in olXmlElements)
            {
                xelemOL.Attribute("FilePath").Value = olNew.FilePath;
                // The entry must already have a Rule attribute, and assigning a null Rule throws
                // ArgumentNullException.
                xelemOL.Attribute("Rule").Value = olNew.Rule;
            }

            garbeRenXmlService.SaveXdoc(xdocGarberenXml, this.garberenXmlPath);

            return true;
        }

        /// <summary>
        /// Removes every entry whose FilePath matches case-insensitively. Returns true even when
        /// none did.
        /// </summary>
        public bool DeleteOptionLink(OptionLinkDto ol)
        {
            if (!this.garbeRenXmlService.ValRootElem(this.garberenXmlPath, "OptionLinks"))
            {
                return false;
            }

            XDocument xdocGarberenXml = this.garbeRenXmlService.GetXdoc(this.garberenXmlPath);

            // Get OptionLink element
            List<XElement> olXmlElements = xdocGarberenXml.Root.Element("OptionLinks")
                .Elements("OptionLink")
                .Where(xelem => String.Equals((string)xelem.Attribute("FilePath"), ol.FilePath, StringComparison.OrdinalIgnoreCase)).ToList();

            // Delete element
            foreach (XElement xelemOL in olXmlElements)
            {
                xelemOL.Remove();
            }

            garbeRenXmlService.SaveXdoc(xdocGarberenXml, this.garberenXmlPath);

            return true;
        }

        /// <summary>
        /// Writes a linked file whose empty OptGroups section GetOptionLink reads as a link with no
        /// groups. It adds nothing to the main file's OptionLinks section. Rule starts as an empty
        /// string, so AddOptionLink can write it without a null.
        /// </summary>
        public OptionLinkDto CreateNewOptionLinkFile(string path)
        {
            OptionLinkDto ol = new OptionLinkDto();
            ol.FilePath = path;
            ol.Rule = "";

            XDocument xdocGarbeRen = new XDocument(new XDeclaration("1.0", null, null));

            // Add GarbeRen
            xdocGarbeRen.Add(new XElement("GarbeRen"));

            xdocGarbeRen.Root.Add(new XElement("OptGroups"));

            this.garbeRenXmlService.SaveXdoc(xdocGarbeRen, path, false);

            return ol;
        }

        // ctors
        public OptionLinkDao(string garberensXmlPath, IGarbeRenXmlService garbeRenXmlService)
        {
            // Both dependencies are required, and a null throws at construction.
            this.garberenXmlPath = garberensXmlPath ?? throw new ArgumentNullException("garberensXmlPath", "GarberensXmlPath cannot be null.");
            this.garbeRenXmlService = garbeRenXmlService ?? throw new ArgumentNullException("garbeRenXmlService", "GarbeRenXmlService cannot be null.");
        }
    }
}
