/*
 * Stores QC option sets as QcOptSet elements inside a QcOptSets element under the document root,
 * matched by Code without regard to case, each with review attributes and an OptSels child listing
 * option-selection codes. Reads build DTOs through ParseQcOptionSetItemFromElement, which resolves
 * those codes by asking optSelDao to look them up in the same document. Every write loads the
 * whole document through the XML service, changes it in memory and saves it with one SaveXdoc
 * call; edit, delete and status updates find targets with TryFindQcOptSets.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using System.Xml.Linq;

namespace GarbeRen.DataIsolation.DAOs
{
    public class QcOptionSetItemDao : IQcOptionSetItemDao, IDataAccessObject
    {
        public string getDatabaseIdentifier()
        {
            return this.garberenXmlPath;
        }

        #region Constructor

        /// <summary>
        /// A null argument throws ArgumentNullException; the path is not checked for emptiness.
        /// </summary>
        public QcOptionSetItemDao(string garberenXmlPath, IOptSelDao optSelDao, IGarbeRenXmlService garbeRenXmlService)
        {
            this.garberenXmlPath = garberenXmlPath ?? throw new ArgumentNullException("garberenXmlPath", "GarberenXmlPath cannot be null.");
            this.optSelDao = optSelDao ?? throw new ArgumentNullException("optSelDao", "OptSelDao cannot be null.");
            this.garbeRenXmlService = garbeRenXmlService ?? throw new ArgumentNullException("garbeRenXmlService", "GarbeRenXmlService cannot be null.");
        }

        #endregion

        #region Methods

        #region Get Methods

        /// <summary>
        /// Gets all QcOptionSetItems from the garberen.xml file.
        /// </summary>
        /// <returns></returns>
        public List<QcOptionSetItemDto> GetQcOptionSetItems()
        {
            // When the section check fails the caller gets an empty list, never null.
            if (!this.garbeRenXmlService.ValRootElem(this.garberenXmlPath, qcOptSetsElem, false))
            {
                return new List<QcOptionSetItemDto>();
            }

            XDocument xdoc = this.garbeRenXmlService.GetXdoc(this.garberenXmlPath);
            return ParseQcOptionSetItemsFromXDocument(xdoc);
        }

        /// <summary>
        /// Gets all QcOptionSetItems from a given XDocument.
        /// </summary>
        /// <param name="xdoc"></param>
        /// <returns></returns>
        public List<QcOptionSetItemDto> GetQcOptionSetItems(XDocument xdoc)
        {
            if (xdoc == null) throw new ArgumentNullException("xdoc", "XDocument cannot be null.");
            // Checks the section on the given document with the XDocument overload of ValRootElem,
            // so no file is read; useful when the caller already holds a loaded document.
            if (!this.garbeRenXmlService.ValRootElem(xdoc, qcOptSetsElem))
            {
                return new List<QcOptionSetItemDto>();
            }

            return ParseQcOptionSetItemsFromXDocument(xdoc);
        }

        /// <summary>
        /// Gets a QcOptionSetItem from the garberen.xml file that has the same QcOptSetCode value as the given QcOptionSetItemDto.
        /// </summary>
        /// <param name="item"></param>
        /// <param name="includeOptSels"></param>
        /// <returns></returns>
        public QcOptionSetItemDto GetQcOptionSetItem(QcOptionSetItemDto item, bool includeOptSels)
        {
            // Only item.Code is used as the lookup key; the other fields of item are ignored.
            if (item == null) throw new ArgumentNullException("item", itemNullMessage);
            if (!this.garbeRenXmlService.ValRootElem(this.garberenXmlPath, qcOptSetsElem, false))
            {
                return null;
            }

            XDocument xdoc = this.garbeRenXmlService.GetXdoc(this.garberenXmlPath);

            // Codes match without regard to case, so item.Code "qa1" finds an element with
            // Code="QA1"; if several match, only the first is parsed.
            var existingQcOptionSetItems = from xelem in
                                               xdoc.Root.Element(qcOptSetsElem).Elements(qcOptSetElem)
                                           where string.Equals((string)xelem.Attribute(codeAttr), item.Code, StringComparison.OrdinalIgnoreCase)
                                           select xelem;

            // Returns null both when the section check fails and when no code matches.
            return (existingQcOptionSetItems.Any()) ? ParseQcOptionSetItemFromElement(existingQcOptionSetItems.First(), xdoc, includeOptSels) : null;
        }

        private QcOptionSetItemDto ParseQcOptionSetItemFromElement(XElement xQcOptSet, XDocument xdoc, bool includeOptSels)
        {
            // The string casts yield null when Code or Name is missing instead of throwing.
            QcOptionSetItemDto item = new QcOptionSetItemDto(
                (string)xQcOptSet.Attribute(codeAttr),
                (string)xQcOptSet.Attribute(nameAttr)
            );

            //Optional attributes need more processing
            {
                XAttribute val;

                // Description is assigned only when present, so a missing attribute leaves
                // whatever the DTO constructor set; Status and the review fields below become null
                // instead.
                if ((val = xQcOptSet.Attribute(descriptionAttr)) != null)
                {
                    item.Description = val.Value;
                }

                item.Status = (string)xQcOptSet.Attribute(statusAttr);
                item.ReviewedBy = (string)xQcOptSet.Attribute(reviewedByAttr);
                item.ReviewedDate = (string)xQcOptSet.Attribute(reviewedDateAttr);

                try
                {
                    // Convert.ToBoolean returns false for a missing attribute, parses "true" or
                    // "false" in any case, and throws FormatException on other text, which the
                    // catch turns into false.
                    item.IsStale = Convert.ToBoolean((string)xQcOptSet.Attribute(isStaleAttr));
                }
                catch
                {
                    item.IsStale = false;
                }

                if (includeOptSels)
                {
                    var xOptSelParent = xQcOptSet.Element(optSelsElem);

                    if (xOptSelParent != null)
                    {
                        foreach (XElement xOptSel in xOptSelParent.Elements())
                        {
                            // Each OptSel child's text is wrapped as a code in an OptSelDto and
                            // looked up in the same document; codes that GetOptSel cannot resolve
                            // come back null and are dropped without error.
                            var currentOptSel = this.optSelDao.GetOptSel(xdoc, new OptSelDto(xOptSel?.Value));
                            if (currentOptSel != null)
                            {
                                item.OptSels.Add(currentOptSel);
                            }
                        }
                    }
                }
            }

            return item;
        }

        private List<QcOptionSetItemDto> ParseQcOptionSetItemsFromXDocument(XDocument xdoc)
        {
            List<QcOptionSetItemDto> result = new List<QcOptionSetItemDto>();

            var xQcOptSets = xdoc.Root.Element(qcOptSetsElem);

            // Sets are returned ordered by Code with the default string comparer, elements lacking
            // a Code sort first as null keys, and every item includes its resolved OptSels.
            return (xQcOptSets == null)
                ? result
                : xQcOptSets.Elements(qcOptSetElem)
                        .OrderBy(x => (string)x.Attribute(codeAttr))
                        .Select(xQcOptSet => ParseQcOptionSetItemFromElement(xQcOptSet, xdoc, true))
                        .ToList();
        }

        /// <summary>
        /// Returns false in two cases: the section check fails (xdoc stays null) or no element has
        /// the code (xdoc loaded, matches empty). All matches are collected so callers can act on
        /// every set sharing the code ignoring case.
        /// </summary>
        private bool TryFindQcOptSets(string code, out XDocument xdoc, out List<XElement> matches)
        {
            xdoc = null;
            matches = null;

            if (!garbeRenXmlService.ValRootElem(garberenXmlPath, qcOptSetsElem, false))
            {
                return false;
            }

            xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);

            matches = xdoc.Root.Element(qcOptSetsElem).Elements(qcOptSetElem)
                .Where(xelem => string.Equals((string)xelem.Attribute(codeAttr), code, StringComparison.OrdinalIgnoreCase))
                .ToList();

            return matches.Count > 0;
        }

        /// <summary>
        /// Writes one OptSel child per DTO holding only its Code, in input order; an empty sequence
        /// gives an empty OptSels element, and a null one throws when enumerated.
        /// </summary>
        private static XElement BuildOptSelsElement(IEnumerable<OptSelDto> optSels)
        {
            XElement result = new XElement(optSelsElem);

            foreach (OptSelDto opt in optSels)
            {
                result.Add(new XElement(optSelElem, opt.Code));
            }

            return result;
        }

        #endregion

        #region Save/Edit Methods

        /// <summary>
        /// Adds a QcOptionSetItem to the garberen.xml file.
        /// </summary>
        /// <param name="item"></param>
        /// <returns></returns>
        public bool AddQcOptionSetItem(QcOptionSetItemDto item)
        {
            // Order matters: the file is created if needed, the section is validated with creation
            // allowed, and only then is the document loaded. Code and Name must be non-null since
            // XAttribute rejects null values; the optional fields fall back to empty text or
            // defaultStatus.
            if (item == null) throw new ArgumentNullException("item", itemNullMessage);
            this.garbeRenXmlService.CreateNewFileIfDontExist(this.garberenXmlPath);
            if (!this.garbeRenXmlService.ValRootElem(this.garberenXmlPath, qcOptSetsElem, true))
            {
                return false;
            }

            XDocument xdoc = this.garbeRenXmlService.GetXdoc(this.garberenXmlPath);
            XElement xQcOptSet = new XElement(qcOptSetElem);
            xQcOptSet.Add(new XAttribute(codeAttr, item.Code));
            xQcOptSet.Add(new XAttribute(nameAttr, item.Name));
            xQcOptSet.Add(new XAttribute(descriptionAttr, item.Description ?? ""));
            xQcOptSet.Add(new XAttribute(statusAttr, item.Status ?? defaultStatus));
            // The bool is written as "true" or "false", which Convert.ToBoolean reads back when
            // parsing.
            xQcOptSet.Add(new XAttribute(isStaleAttr, item.IsStale));  
            xQcOptSet.Add(new XAttribute(reviewedByAttr, item.ReviewedBy ?? ""));  
            xQcOptSet.Add(new XAttribute(reviewedDateAttr, item.ReviewedDate ?? ""));  
            xQcOptSet.Add(BuildOptSelsElement(item.OptSels));

            XElement xQcOptSets = xdoc.Root.Element(qcOptSetsElem);
            // The duplicate check ignores case, so adding "AB" when "ab" exists returns false and
            // nothing is saved.
            if (xQcOptSets.Elements(qcOptSetElem).Any(x => string.Equals((string)x.Attribute(codeAttr), item.Code, StringComparison.OrdinalIgnoreCase)))
            {
                return false;
            }

            xQcOptSets.Add(xQcOptSet);
            this.garbeRenXmlService.SaveXdoc(xdoc, this.garberenXmlPath);

            return true;
        }

        /// <summary>
        /// The set is found by item.Code and rewritten with every field from updated, including a
        /// possibly new code. A null updated.Code or Name removes that attribute rather than
        /// throwing, because SetAttributeValue deletes on null.
        /// </summary>
        public bool EditQcOptionSetItem(QcOptionSetItemDto item, QcOptionSetItemDto updated)
        {
            if (item == null) throw new ArgumentNullException("item", itemNullMessage);
            if (updated == null) throw new ArgumentNullException("updated", "Updated QcOptionSetItem cannot be null.");

            XDocument xdoc;
            List<XElement> matches;
            if (!TryFindQcOptSets(item.Code, out xdoc, out matches))
            {
                return false;
            }

            // Rejects the edit when a set outside the matches already has the new code. Example:
            // with sets A and B, renaming A to "b" fails, while renaming A to "a" succeeds because
            // A itself is excluded.
            if (xdoc.Root.Element(qcOptSetsElem).Elements(qcOptSetElem).Any(x => !matches.Contains(x) && string.Equals((string)x.Attribute(codeAttr), updated.Code, StringComparison.OrdinalIgnoreCase)))
            {
                return false;
            }

            foreach (var xEntry in matches)
            {
                // The code may change here; a new code that clashes with another set rejects the
                // edit above.
                xEntry.SetAttributeValue(codeAttr, updated.Code);
                xEntry.SetAttributeValue(nameAttr, updated.Name);
                xEntry.SetAttributeValue(descriptionAttr, updated.Description ?? "");
                xEntry.SetAttributeValue(statusAttr, updated.Status ?? defaultStatus);
                xEntry.SetAttributeValue(isStaleAttr, updated.IsStale);
                xEntry.SetAttributeValue(reviewedByAttr, updated.ReviewedBy ?? "");
                xEntry.SetAttributeValue(reviewedDateAttr, updated.ReviewedDate ?? "");
                try
                {
                    // Every existing OptSels child is removed before a fresh one is appended, so
                    // the element ends with exactly one.
                    xEntry.Elements(optSelsElem).Remove();
                }
                catch
                {
                    //Ignore
                }
                xEntry.Add(BuildOptSelsElement(updated.OptSels));
            }

            this.garbeRenXmlService.SaveXdoc(xdoc, this.garberenXmlPath);
            return true;
        }

        #endregion

        #region Delete Methods

        /// <summary>
        /// Deletes an existing QcOptionSetItem from the garberens.xml file.
        /// </summary>
        /// <param name="item"></param>
        /// <returns></returns>
        public bool DelQcOptionSetItem(QcOptionSetItemDto item) {
            if (item == null) throw new ArgumentNullException("item", itemNullMessage);

            XDocument xdoc;
            List<XElement> matches;
            if (!TryFindQcOptSets(item.Code, out xdoc, out matches))
            {
                return false;
            }

            // Only the first match is removed; further sets sharing the code stay in the file.
            matches[0].Remove();

            this.garbeRenXmlService.SaveXdoc(xdoc, this.garberenXmlPath);
            return true;
        }

        #endregion
        #endregion

        /// <summary>
        /// Changes only status, reviewer, review date and staleness, leaving Code, Name,
        /// Description and OptSels as they are, on every set matching item.Code; a null Status is
        /// stored as defaultStatus.
        /// </summary>
        public bool SaveQcOptionSetItemStatus(QcOptionSetItemDto item)
        {
            if (item == null) throw new ArgumentNullException("item", itemNullMessage);

            XDocument xdoc;
            List<XElement> matches;
            if (!TryFindQcOptSets(item.Code, out xdoc, out matches))
            {
                return false;
            }

            foreach (var xEntry in matches)
            {
                xEntry.SetAttributeValue(statusAttr, item.Status ?? defaultStatus);
                xEntry.SetAttributeValue(reviewedByAttr, item.ReviewedBy ?? "");
                xEntry.SetAttributeValue(reviewedDateAttr, item.ReviewedDate ?? "");
                xEntry.SetAttributeValue(isStaleAttr, item.IsStale);
            }

            this.garbeRenXmlService.SaveXdoc(xdoc, this.garberenXmlPath);
            return true;
        }

        #region Data Members

        private readonly string garberenXmlPath;
        private readonly IOptSelDao optSelDao;
        private readonly IGarbeRenXmlService garbeRenXmlService;

        /// <summary>
        /// These names define the on-disk format read and written by every method; renaming one
        /// leaves sets in existing files unreachable to this class.
        /// </summary>
        private const string qcOptSetsElem = "QcOptSets";
        private const string qcOptSetElem = "QcOptSet";
        private const string codeAttr = "Code";
        private const string nameAttr = "Name";
        private const string descriptionAttr = "Description";
        private const string statusAttr = "Status";
        private const string reviewedByAttr = "ReviewedBy";
        private const string reviewedDateAttr = "ReviewedDate";
        private const string isStaleAttr = "IsStale";
        private const string optSelsElem = "OptSels";
        private const string optSelElem = "OptSel";
        /// <summary>
        /// Stored whenever a write receives a null Status.
        /// </summary>
        private const string defaultStatus = "NeedsReview";
        private const string itemNullMessage = "QcOptionSetItem cannot be null.";

        #endregion

    }
}
