using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Xml.Linq;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;

namespace GarbeRen.DataIsolation.DAOs
{
    /// <summary>
    /// Data access object for OptSet entities in GarbeRens XML files.
    /// </summary>
    public class OptSetDao : IOptSetDao, IDataAccessObject
    {
        private readonly string garberenXmlPath;
        private readonly IOptSelDao optSelDao;
        private readonly IGarbeRenXmlService garbeRenXmlService;


        /// <summary>
        /// Gets a unique identifier for the database (e.g., file path).
        /// </summary>
        /// <returns>A string identifying the database, or null if there is a problem.</returns>
        public string getDatabaseIdentifier()
        {
            return garberenXmlPath;
        }

        /// <summary>
        /// Retrieves an OptSet by its code, including its associated OptSels.
        /// </summary>
        /// <param name="xdoc">The XDocument containing OptSet data.</param>
        /// <param name="optSet">The OptSetDto containing the code to search for.</param>
        /// <returns>The found OptSetDto or null if not found.</returns>
        /// <exception cref="ArgumentNullException">Thrown when xdoc or optSet is null.</exception>
        public OptSetDto GetOptSet(XDocument xdoc, OptSetDto optSet)
        {
            return GetOptSet(xdoc, optSet, true);
        }

        /// <summary>
        /// Retrieves an OptSet by its code from an XDocument
        /// </summary>
        /// <param name="xdoc">The XDocument containing OptSet data.</param>
        /// <param name="optSet">The OptSetDto containing the code to search for.</param>
        /// <param name="IncludeOptSels">If true, the OptSels associated with the OptSet are also retrieved.</param>
        /// <returns>The found OptSetDto or null if not found.</returns>
        /// <exception cref="ArgumentNullException">Thrown when xdoc or optSet is null.</exception>
        public OptSetDto GetOptSet(XDocument xdoc, OptSetDto optSet, bool IncludeOptSels)
        {
            if (xdoc == null)
            {
                throw new ArgumentNullException(nameof(xdoc), "XDocument cannot be null.");
            }
            if (optSet == null)
            {
                throw new ArgumentNullException(nameof(optSet), "OptSet cannot be null.");
            }

            // Check if the root element "OptSets" exists but avoid checking if it has values
            if (garbeRenXmlService.ValRootElem(xdoc, "OptSets") == false)
            {
                return null;
            }

            IEnumerable<XElement> res = xdoc.Root.Element("OptSets").Elements("OptSet")
                    .Where(xelem => xelem.Attribute("Code")?.Value.ToLower() == optSet.Code.ToLower());


            // Any() and First() each run the query again, so the filter is evaluated twice. The
            // result stays correct because the document is not changed in between.
            if(!res.Any()) return null;

            XElement xotst = res.First();

            OptSetDto ostfound = new OptSetDto(xotst.Attribute("Code")?.Value, xotst.Attribute("Name")?.Value);
            if(xotst.Attribute("Description") != null)
            {
                ostfound.Description = xotst.Attribute("Description").Value;
            }

            try
            {
                // Convert.ToBoolean turns a null value into false. A missing ForMaterials
                // attribute gives false, and only a value that is present but not parseable falls
                // back to true.
                ostfound.ForMaterials = Convert.ToBoolean(xotst.Attribute("ForMaterials")?.Value);
            }
            catch { ostfound.ForMaterials = true; }

            if (IncludeOptSels) // If IncludeOptSels == true, retrieve all OptSel with this value
            {
                // Each set is expected to have an OptSels child. If it does not, Element returns
                // null and the loop throws.
                foreach (XElement xos in xotst.Element("OptSels").Elements())
                {
                    OptSelDto os = optSelDao.GetOptSel(xdoc, new OptSelDto(xos?.Value));
                    // Entries that the selection lookup cannot resolve are skipped silently, so
                    // the returned set can list fewer selections than the file holds.
                    if(os != null) ostfound.OptSels.Add(os);
                }
            }

            return ostfound;
        }

        /// <summary>
        /// Gets an OptSet that contains exactly all the OptSels in the IList optSels
        /// </summary>
        /// <param name="optSels"></param>
        /// <returns>Returns an OptSetDto if all the OptSels in the list appear in any OptSet in the garberens XDocument; otherwise returns null</returns>
        /// <exception cref="ArgumentNullException"></exception>
        public OptSetDto GetOptSetBySels(IList<OptSelDto> optSels)
        {
            if (optSels == null)
            {
                throw new ArgumentNullException(nameof(optSels), "OptSels cannot be null.");
            }

            if (garbeRenXmlService.ValRootElem(garberenXmlPath, "OptSets", false) == false) return null;

            XDocument xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);

            IEnumerable<XElement> consXOptSets = xdoc.Root.Element("OptSets").Elements("OptSet");
            foreach (XElement xOptSet in consXOptSets)
            {
                bool found = false;

                // Only sets with the same number of selection entries as optSels are considered.
                // Together with the per-code check below, that is an exact match when neither side
                // repeats a code; a duplicate on one side can let a set with different contents
                // pass.
                if (xOptSet.Element("OptSels").Elements().Count() != optSels.Count) continue;

                foreach (OptSelDto os in optSels)
                {
                    // The code match here is case-sensitive, unlike lookups by set code, which
                    // ignore case.
                    IEnumerable<XElement> selected_element = xOptSet.Element("OptSels")
                        .Elements().Where(xopt => xopt.Value == os.Code);

                    if (!selected_element.Any())
                    {
                        // Here "found" means a selection is missing, so the name is inverted: true
                        // rejects this set and false accepts it.
                        found = true;
                        break;
                    }
                }

                // Returns the first set in document order that passes. If several sets hold the
                // same selections, the later ones are never reached.
                if (!found)
                {
                    // Return first OptSet that has all the OptSels (same count of OptSels)
                    OptSetDto optsetRet = new OptSetDto(xOptSet.Attribute("Code").Value, xOptSet.Attribute("Name").Value);
                    if (xOptSet.Attribute("Description") != null)
                    {
                        optsetRet.Description = xOptSet.Attribute("Description").Value;
                    }
                    try
                    {
                        optsetRet.ForMaterials = Convert.ToBoolean(xOptSet.Attribute("ForMaterials").Value);
                    }
                    catch { optsetRet.ForMaterials = true; }

                    // The returned selections are looked up from the caller's list, not from the
                    // stored entries. Codes that the selection lookup cannot resolve are dropped,
                    // so the result can hold fewer selections than the set stores.
                    foreach (OptSelDto os in optSels)
                    {
                        // This lookup goes by path rather than by the already loaded xdoc, so it
                        // may read the file again for each selection.
                        OptSelDto optsel_new = optSelDao.GetOptSel(garberenXmlPath, new OptSelDto(os.Code)); // Get the OptSel in the database, it doesn't have same instance of value
                        if (optsel_new != null)
                        {
                            optsetRet.OptSels.Add(optsel_new);
                        }
                    }

                    return optsetRet;
                }
            }

            return null;
        }

        /// <summary>
        /// Retrieves an OptSet by its code, including optionally its associated OptSels.
        /// </summary>
        /// <param name="ost">The OptSetDto containing the code to search for.</param>
        /// <param name="IncludeOptSels">If true, the OptSels associated with the OptSet are also retrieved.</param>
        /// <returns>The found OptSetDto or null if not found.</returns>
        /// <exception cref="ArgumentNullException">Thrown when ost is null.</exception>
        public OptSetDto GetOptSet(OptSetDto ost, bool IncludeOptSels)
        {
            if (ost == null)
            {
                throw new ArgumentNullException(nameof(ost), "ost cannot be null.");
            }

            // Check if the root element "OptSets" exists but avoid checking if it has values
            if (garbeRenXmlService.ValRootElem(garberenXmlPath, "OptSets", false) == false)
            {
                return null;
            }

            XDocument xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);

            IEnumerable<XElement> res = xdoc.Root.Element("OptSets").Elements("OptSet")
                    .Where(xelem => xelem.Attribute("Code").Value.ToLower() == ost.Code.ToLower());

            if (res.Any())
            {
                XElement xotst = res.First();

                OptSetDto ostfound = new OptSetDto(xotst.Attribute("Code").Value, xotst.Attribute("Name").Value);
                if (xotst.Attribute("Description") != null)
                {
                    ostfound.Description = xotst.Attribute("Description").Value;
                }

                try
                {
                    // Unlike the xdoc overload, the attribute is dereferenced without "?.". A
                    // missing ForMaterials attribute throws inside the try, so it becomes true
                    // here but false in the xdoc overload.
                    ostfound.ForMaterials = Convert.ToBoolean(xotst.Attribute("ForMaterials").Value);
                }
                catch { ostfound.ForMaterials = true; }

                if (IncludeOptSels) // If IncludeOptSels is true, retrieve all OptSel with this value
                {
                    foreach (XElement xos in xotst.Element("OptSels").Elements())
                    {
                        OptSelDto os = optSelDao.GetOptSel(xdoc, new OptSelDto(xos.Value));
                        if (os != null)
                        {
                            ostfound.OptSels.Add(os);
                        }
                    }
                }

                return ostfound;
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Retrieves a list of OptSets containing the specified OptSel.
        /// </summary>
        /// <param name="os">The OptSelDto to search for within OptSets.</param>
        /// <returns>A list of OptSetDto containing the specified OptSel.</returns>
        public IList<OptSetDto> GetOptSetsContaining(OptSelDto os)
        {
            // Returns null rather than an empty list when the root section is missing. GetOptSets
            // returns an empty list in the same situation, so callers must handle both.
            if (garbeRenXmlService.ValRootElem(garberenXmlPath, "OptSets", false) == false)
            {
                return null;
            }

            List<OptSetDto> optSets = new List<OptSetDto>();

            XDocument xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);

            IEnumerable<XElement> consXOptSets = xdoc.Root.Element("OptSets").Elements("OptSet");
            foreach (XElement xOptSet in consXOptSets)
            {
                IEnumerable<XElement> selected_element = xOptSet.Element("OptSels").Elements()
                    .Where(xopt => xopt.Value == os.Code);

                if (selected_element.Any())
                {
                    OptSetDto optsetRet = new OptSetDto(xOptSet.Attribute("Code")?.Value, xOptSet.Attribute("Name")?.Value);
                    if (xOptSet.Attribute("Description") != null)
                    {
                        optsetRet.Description = xOptSet.Attribute("Description").Value;
                    }
                    try
                    {
                        optsetRet.ForMaterials = Convert.ToBoolean(xOptSet.Attribute("ForMaterials").Value);
                    }
                    catch { optsetRet.ForMaterials = true; }

                    IEnumerable<XElement> consXOptSels = xOptSet.Element("OptSels").Elements();
                    foreach (XElement xOptSel in consXOptSels)
                    {
                        // Each matching set is returned with all of its own selections, not just
                        // the one searched for.
                        OptSelDto item_optsel = optSelDao.GetOptSel(garberenXmlPath, new OptSelDto(xOptSel.Value));
                        if (item_optsel != null)
                        {
                            optsetRet.OptSels.Add(item_optsel);
                        }
                    }
                    optSets.Add(optsetRet);
                }
            }

            return optSets;
        }

        /// <summary>
        /// Retrieves all OptSets from an XML file.
        /// </summary>
        /// <returns>A list of OptSetDto.</returns>
        public IList<OptSetDto> GetOptSets()
        {
            List<OptSetDto> optSets = new List<OptSetDto>();

            // Check if the root element "OptSets" exists but avoid checking if it has values
            if (garbeRenXmlService.ValRootElem(garberenXmlPath, "OptSets", false) == false)
            {
                return optSets;
            }

            XDocument xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);

            optSets.AddRange(ParseOptSetsFromXDocument(xdoc));

            return optSets;
        }

        /// <summary>
        /// Loads all OptSets from an XML file.
        /// </summary>
        /// <param name="xdoc">The XDocument containing the XML data.</param>
        /// <returns>A list of OptSetDto.</returns>
        public IList<OptSetDto> GetOptSets(XDocument xdoc)
        {
            List<OptSetDto> optSets = new List<OptSetDto>();

            if (garbeRenXmlService.ValRootElem(xdoc, "OptSets") == false)
            {
                return optSets;
            }

            optSets.AddRange(ParseOptSetsFromXDocument(xdoc));

            return optSets;
        }

        /// <summary>
        /// Common method to parse OptSets from XDocument.
        /// </summary>
        /// <param name="xdoc">The XDocument containing the XML data.</param>
        /// <returns>A list of OptSetDto.</returns>
        private IList<OptSetDto> ParseOptSetsFromXDocument(XDocument xdoc)
        {
            List<OptSetDto> optSets = new List<OptSetDto>();

            var consXOptSets = xdoc.Root.Element("OptSets")
                .Elements("OptSet")
                .OrderBy(xelem => (string)xelem.Attribute("Code"));

            foreach (var xOptSet in consXOptSets)
            {
                var optSet = new OptSetDto(
                        (string)xOptSet.Attribute("Code"),
                        (string)xOptSet.Attribute("Name"));

                var descAttr = xOptSet.Attribute("Description");
                if (descAttr != null) optSet.Description = descAttr.Value;

                try
                {
                    optSet.ForMaterials = Convert.ToBoolean(xOptSet.Attribute("ForMaterials").Value);
                }
                catch { optSet.ForMaterials = true; }

                ObservableCollection<OptSelDto> osCollection = new ObservableCollection<OptSelDto>();

                // Selections are sorted by their code text, so the list order can differ from the
                // order in the file.
                var consXOptSels = xOptSet.Element("OptSels").Elements().OrderBy(xOptSel => xOptSel.Value);
                foreach (var xOptSel in consXOptSels)
                {
                    OptSelDto os = optSelDao.GetOptSel(xdoc, new OptSelDto(xOptSel.Value));
                    if (os != null)
                    {
                        osCollection.Add(os);
                    }
                }

                // Clear runs first so that any selections the DTO constructor may have added are
                // not kept next to the ones just loaded.
                optSet.OptSels.Clear();
                foreach (OptSelDto item_os in osCollection)
                {
                    optSet.OptSels.Add(item_os);
                }

                optSets.Add(optSet);
            }

            return optSets;
        }

        /// <summary>
        /// Adds an OptSet to the XML file.
        /// </summary>
        /// <param name="ost">The OptSetDto to add.</param>
        /// <returns>True if the OptSet was added successfully, false otherwise.</returns>
        /// <exception cref="ArgumentNullException">Thrown when ost is null.</exception>
        public bool AddOptSet(OptSetDto ost)
        {
            if (ost == null)
            {
                throw new ArgumentNullException(nameof(ost), "OptSet cannot be null.");
            }

            // The file must exist before validation. The true argument passed to ValRootElem
            // differs from the false used by the readers, so adding may create the "OptSets"
            // section when it is absent.
            garbeRenXmlService.CreateNewFileIfDontExist(garberenXmlPath);

            if (garbeRenXmlService.ValRootElem(garberenXmlPath, "OptSets", true) == false)
            {
                return false;
            }

            XDocument xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);

            var xOptSet = new XElement("OptSet");
            xOptSet.Add(new XAttribute("Code", ost.Code));
            xOptSet.Add(new XAttribute("Name", ost.Name));
            // XAttribute throws ArgumentNullException for a null value, so a null Code, Name or
            // Description aborts the add before anything is saved.
            xOptSet.Add(new XAttribute("Description", ost.Description));
            // Booleans are written through XAttribute's conversion as "true"/"false", which
            // Convert.ToBoolean reads back.
            xOptSet.Add(new XAttribute("ForMaterials", ost.ForMaterials));

            XElement xOptSels = new XElement("OptSels");
            foreach (var os in ost.OptSels)
            {
                xOptSels.Add(new XElement("OptSel", os.Code));
            }
            xOptSet.Add(xOptSels);

            // No check is made for an existing set with the same code, so duplicates can be added.
            // The lookups return only the first of them.
            xdoc.Root.Element("OptSets").Add(xOptSet);
            garbeRenXmlService.SaveXdoc(xdoc, garberenXmlPath);

            return true;
        }

        /// <summary>
        /// Adds a list of OptSets to the XML file.
        /// 
        /// NOTE: this does not check if the OptSet is already in the XML file.
        /// </summary>
        /// <param name="ostList">The list of OptSets to add.</param>
        /// <returns>True if the OptSets were added successfully, false otherwise.</returns>
        /// <exception cref="ArgumentNullException">Thrown when ostList is null.</exception>
        public bool AddOptSets(IList<OptSetDto> ostList)
        {
            if (ostList == null)
            {
                throw new ArgumentNullException(nameof(ostList), "OptSets cannot be null.");
            }

            garbeRenXmlService.CreateNewFileIfDontExist(garberenXmlPath);

            if (garbeRenXmlService.ValRootElem(garberenXmlPath, "OptSets", true) == false)
            {
                return false;
            }

            XDocument xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);

            foreach (OptSetDto ost in ostList)
            {
                var xOptSet = new XElement("OptSet");
                xOptSet.Add(new XAttribute("Code", ost.Code));
                xOptSet.Add(new XAttribute("Name", ost.Name));
                xOptSet.Add(new XAttribute("Description", ost.Description));
                xOptSet.Add(new XAttribute("ForMaterials", ost.ForMaterials));

                XElement optSels = new XElement("OptSels");
                foreach (OptSelDto os in ost.OptSels)
                {
                    optSels.Add(new XElement("OptSel", os.Code));
                }
                xOptSet.Add(optSels);

                xdoc.Root.Element("OptSets").Add(xOptSet);
            }

            // The file is saved once after every set has been appended. An exception partway
            // through the list leaves the file unchanged.
            garbeRenXmlService.SaveXdoc(xdoc, garberenXmlPath);

            return true;
        }

        /// <summary>
        /// Edits an existing OptSet in the XML file.
        /// </summary>
        /// <param name="ost">The original OptSet to edit.</param>
        /// <param name="tost">The updated OptSet values.</param>
        /// <returns>True if the OptSet was edited successfully, false otherwise.</returns>
        /// <exception cref="ArgumentNullException">Thrown when tost is null.</exception>
        public bool EditOptSet(OptSetDto ost, OptSetDto tost)
        {
            if (tost == null)
            {
                throw new ArgumentNullException(nameof(tost), "tost cannot be null.");
            }

            // Check if the root element "OptSets" exists but avoid checking if it has values
            if (garbeRenXmlService.ValRootElem(garberenXmlPath, "OptSets", false) == false)
            {
                return false;
            }

            XDocument xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);

            // Find all OptSet elements with the original code
            List<XElement> xOptSets = xdoc.Root
                .Element("OptSets")
                .Elements("OptSet")
                .Where(xelem => string.Equals((string)xelem.Attribute("Code"), ost.Code, StringComparison.OrdinalIgnoreCase))
                .ToList();

            foreach (var xOptSet in xOptSets)
            {
                // Update OptSet attributes
                xOptSet.SetAttributeValue("Code", tost.Code);
                xOptSet.SetAttributeValue("Name", tost.Name);

                // SetAttributeValue already adds a missing attribute. The difference is that Add
                // throws on a null Description, while SetAttributeValue removes the attribute when
                // given null.
                if (xOptSet.Attribute("Description") != null)
                {
                    xOptSet.SetAttributeValue("Description", tost.Description);
                }
                else
                {
                    xOptSet.Add(new XAttribute("Description", tost.Description));
                }

                try
                {
                    xOptSet.SetAttributeValue("ForMaterials", tost.ForMaterials);
                }
                catch
                {
                    xOptSet.Add(new XAttribute("ForMaterials", tost.ForMaterials));
                }

                // Remove all OptSels elements
                try
                {
                    // Removes every OptSels child, including duplicates, before a single new one
                    // is written. This keeps the one-OptSels-per-set layout the readers rely on.
                    xOptSet.Elements("OptSels").Remove();
                }
                catch { }

                // Create and set new OptSels
                XElement xOptSels = new XElement("OptSels");
                foreach (var os in tost.OptSels)
                {
                    xOptSels.Add(new XElement("OptSel", os.Code));
                }
                xOptSet.Add(xOptSels);
            }

            // Save the updated XML
            garbeRenXmlService.SaveXdoc(xdoc, garberenXmlPath);

            // Returns true even when no set matched the original code; in that case the file is
            // saved unchanged.
            return true;
        }

        /// <summary>
        /// Deletes an OptSet from the XML file.
        /// </summary>
        /// <param name="ost">The OptSetDto to delete.</param>
        /// <returns>True if the OptSet was deleted successfully, false otherwise.</returns>
        public bool DelOptSet(OptSetDto ost)
        {
            // Check if the root element "OptSets" exists but avoid checking if it has values
            if (garbeRenXmlService.ValRootElem(garberenXmlPath, "OptSets", false) == false)
            {
                return false;
            }

            XDocument xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);

            List<XElement> xOptSet = xdoc.Root
                .Element("OptSets")
                .Elements("OptSet")
                .Where(xelem => string.Equals((string)xelem.Attribute("Code"), ost.Code, StringComparison.OrdinalIgnoreCase))
                .ToList();

            if (xOptSet.Count == 0)
            {
                // Nothing is saved when there is no match.
                return false; // No matching OptSet found, return false
            }

            // Delete the first matching OptSet found
            xOptSet[0].Remove();

            // Save the changes to the XML file
            garbeRenXmlService.SaveXdoc(xdoc, garberenXmlPath);

            return true; // OptSet deleted successfully
        }

        /// <summary>
        /// Deletes a collection of OptSets from the XML file.
        /// </summary>
        /// <param name="ostList">The list of OptSetDto objects to delete.</param>
        /// <returns>True if OptSets were deleted successfully, false otherwise.</returns>
        /// <exception cref="ArgumentNullException">Thrown when ostList is null.</exception>
        public bool DelOptSets(IList<OptSetDto> ostList)
        {
            if (ostList == null)
            {
                throw new ArgumentNullException(nameof(ostList), "ostList cannot be null.");
            }

            // Check if the root element "OptSets" exists but avoid checking if it has values
            if (garbeRenXmlService.ValRootElem(garberenXmlPath, "OptSets", false) == false)
            {
                return false;
            }

            XDocument xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);

            foreach (OptSetDto ost in ostList)
            {
                List<XElement> xOptSets = xdoc.Root
                        .Element("OptSets")
                        .Elements("OptSet")
                        .Where(xelem => xelem.Attribute("Code").Value.ToLower() == ost.Code.ToLower())
                        .ToList();

                foreach (XElement xOptSet in xOptSets)
                {
                    xOptSet.Remove();
                }
            }

            // Save the changes to the XML file
            garbeRenXmlService.SaveXdoc(xdoc, garberenXmlPath);

            // Returns true even if none of the listed codes were found.
            return true;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="OptSetDao"/> class with a specific path to the GarbeRens XML file.
        /// </summary>
        /// <param name="garberensXmlPath">The path to the GarbeRens XML file.</param>
        /// <param name="optSelDao">The OptSelDao to use.</param>
        /// <param name="garbeRenXmlService">The GarbeRen XML service to use.</param>
        /// <exception cref="ArgumentNullException">Thrown when garberensXmlPath, optSelDao or garbeRenXmlService is null.</exception>
        public OptSetDao(string garberensXmlPath, IOptSelDao optSelDao, IGarbeRenXmlService garbeRenXmlService)
        {
            // Only null is rejected. An empty path is accepted here and is used as is by the file
            // service.
            this.garberenXmlPath = garberensXmlPath ?? throw new ArgumentNullException(nameof(garberensXmlPath), "GarberensXmlPath cannot be null.");
            this.optSelDao = optSelDao ?? throw new ArgumentNullException(nameof(optSelDao), "OptSelDao cannot be null.");
            this.garbeRenXmlService = garbeRenXmlService ?? throw new ArgumentNullException(nameof(garbeRenXmlService), "GarbeRenXmlService cannot be null.");
        }
    }
}
