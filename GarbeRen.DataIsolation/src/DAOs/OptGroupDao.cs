/*
 * Reads and writes option groups and their option selections in an XML file whose root holds an
 * OptGroups element, each OptGroup carrying Sort, Name, Code and Rule attributes, MultiSel and
 * RequireSel flags and an OptSels child. Lookups build OptGroupDto objects with OptSelDto
 * children, and DefaultSel is set from a selection marked IsDefault only when the group has
 * RequireSel. When asked, lookups fall back to files listed by the option link DAO, searching them
 * one level deep. GetOptGroups merges linked groups and selections into the local list, joining
 * rules with OR and marking selections found in a given list. Writes load the configured file
 * through the XML service, change the element tree and save it back, and the Prefix, Elevations
 * and FloorsFoundations attributes are written only when that file's directory holds a .rvt file.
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
    /// <summary>
    /// Handles all Data Access Operations for Option Groups and their related data.
    /// </summary>
    public class OptGroupDao : IOptGroupDao, IDataAccessObject
    {
        /// <summary>
        /// Path of the configured XML file: the default for lookups given a null or empty path, the
        /// only file that writes touch, and the file whose directory is scanned for .rvt files.
        /// </summary>
        private readonly string garberenXmlPath;
        /// <summary>
        /// Supplies the linked files that lookups fall back to when IncludeLinks is true.
        /// </summary>
        private readonly IOptionLinkDao optionLinkDao;
        /// <summary>
        /// Loads, validates and saves XDocuments; no document is kept between calls.
        /// </summary>
        private readonly IGarbeRenXmlService garbeRenXmlService;

        /// <summary>
        /// The configured file path is what identifies this data source.
        /// </summary>
        public string getDatabaseIdentifier()
        {
            return garberenXmlPath;
        }

        #region Read Operations

        /// <summary>
        /// Looks up a group by Code, case-insensitively, in an XDocument the caller has already
        /// loaded, and returns the first match with its selections, or null.
        /// </summary>
        public OptGroupDto GetOptGroupByCode(XDocument xdoc, string code, bool IncludeLinks)
        {
            // Returns null before any link lookup when the document fails validation, so links are
            // never searched for an invalid local document.
            if (!garbeRenXmlService.ValRootElem(xdoc, "OptGroups"))
                return null;

            // Find the OptGroup that has a matching Code
            foreach (XElement xElem in xdoc.Root.Element("OptGroups").Elements())
            {
                // Groups without a Code attribute are skipped, so they can never match.
                var codeAttr = xElem.Attribute("Code");
                if (codeAttr == null ||
                    !System.String.Equals(codeAttr.Value, code, System.StringComparison.OrdinalIgnoreCase))
                    continue;

                // Create the new OptGroup in memory
                OptGroupDto optgroup = new OptGroupDto(
                    (xElem.Attribute("Sort").Value),
                    (xElem.Attribute("Name").Value),
                    (xElem.Attribute("Rule").Value),
                    bool.Parse(xElem.Attribute("MultiSel")?.Value),
                    bool.Parse(xElem.Attribute("RequireSel")?.Value)
                );
                // The Code is copied from the attribute as stored, so its casing can differ from
                // the code that was searched for.
                optgroup.Code = codeAttr.Value;

                // Create the new OptSel/s in memory
                foreach (XElement _xElem in xElem.Element("OptSels").Elements())
                {
                    // The Code, Name, Rule and Abbr attributes are required on each OptSel, and
                    // IsDefault must hold "True" or "False" because bool.Parse throws on a missing
                    // or other value.
                    OptSelDto optsel = new OptSelDto(
                        (_xElem.Attribute("Code").Value),
                        (_xElem.Attribute("Name").Value),
                        (_xElem.Attribute("Rule").Value),
                        (_xElem.Attribute("Abbr").Value),
                        bool.Parse(_xElem.Attribute("IsDefault")?.Value),
                        optgroup
                    );

                    // Number is optional and left unset when the attribute is missing.
                    if (_xElem.Attribute("Number") != null)
                    {
                        optsel.Number = _xElem.Attribute("Number").Value;
                    }

                    optgroup.OptSels.Add(optsel);

                    // If several selections are marked IsDefault, the last one in document order
                    // becomes DefaultSel.
                    if (optgroup.RequireSel && optsel.IsDefault)
                    {
                        optgroup.DefaultSel = optsel;
                    }
                }

                return optgroup;
            }

            // Links come from the given document; each linked file is read through the path
            // overload with IncludeLinks false, so links of linked files are not followed and the
            // first file that has the code wins.
            if (IncludeLinks)
            {
                foreach (OptionLinkDto ol in optionLinkDao.GetOptionLinks(xdoc))
                {
                    OptGroupDto og = GetOptGroupByCode(ol.FilePath, code, false);
                    if (og != null)
                        return og;
                }
            }

            return null;
        }

        /// <summary>
        /// Works like the XDocument overload but loads the document itself from path, using the
        /// configured file when path is null or empty.
        /// </summary>
        public OptGroupDto GetOptGroupByCode(string path, string code, bool IncludeLinks)
        {
            if (string.IsNullOrEmpty(path))
            {
                path = garberenXmlPath;
            }

            // A missing file or an invalid root gives null without any link lookup.
            if (!garbeRenXmlService.ValRootElem(path, "OptGroups", false))
            {
                return null;
            }

            XDocument xdoc = garbeRenXmlService.GetXdoc(path);

            foreach (XElement xElem in xdoc.Root.Element("OptGroups").Elements())
            {
                var codeAttr = xElem.Attribute("Code");
                if (codeAttr == null ||
                    !System.String.Equals(codeAttr.Value, code, System.StringComparison.OrdinalIgnoreCase))
                    continue;

                OptGroupDto optgroup = new OptGroupDto(
                    (xElem.Attribute("Sort").Value),
                    (xElem.Attribute("Name").Value),
                    (xElem.Attribute("Rule").Value),
                    bool.Parse(xElem.Attribute("MultiSel")?.Value),
                    bool.Parse(xElem.Attribute("RequireSel")?.Value)
                );

                optgroup.Code = codeAttr.Value;

                foreach (XElement _xElem in xElem.Element("OptSels").Elements())
                {
                    OptSelDto optsel = new OptSelDto(
                        (_xElem.Attribute("Code").Value),
                        (_xElem.Attribute("Name").Value),
                        (_xElem.Attribute("Rule").Value),
                        (_xElem.Attribute("Abbr").Value),
                        bool.Parse(_xElem.Attribute("IsDefault")?.Value),
                        optgroup
                    );

                    if (_xElem.Attribute("Number") != null)
                    {
                        optsel.Number = _xElem.Attribute("Number").Value;
                    }

                    optgroup.OptSels.Add(optsel);

                    if (optgroup.RequireSel && optsel.IsDefault)
                    {
                        optgroup.DefaultSel = optsel;
                    }
                }

                return optgroup;
            }

            // Links here are the ones listed in the file at path, not in the configured file.
            if (IncludeLinks)
            {
                foreach (OptionLinkDto ol in optionLinkDao.GetOptionLinks(path))
                {
                    OptGroupDto og = GetOptGroupByCode(ol.FilePath, code, false);
                    if (og != null)
                        return og;
                }
            }

            return null;
        }

        /// <summary>
        /// Builds every local group sorted by Sort, with selections sorted by Code, then merges
        /// linked groups into it; a selection whose Code appears in SelList is marked IsSelected.
        /// </summary>
        public IList<OptGroupDto> GetOptGroups(IList<OptSelDto> SelList, XDocument xdoc, bool IncludeLinks)
        {
            List<OptGroupDto> optgroups = new List<OptGroupDto>();

            // Validation always checks the configured file, even when the caller passes an xdoc;
            // if it fails, no local groups are read, but linked groups can still be added.
            if (garbeRenXmlService.ValRootElem(garberenXmlPath, "OptGroups", false))
            {
                // A null xdoc means the configured file is loaded here.
                if (xdoc == null)
                {
                    xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);
                }

                // Sort is a string, so the order is by string comparison: groups with Sort "10"
                // and "2" come out as "10" then "2".
                var xOptGroups =
                    from xelem in xdoc.Root.Element("OptGroups").Elements()
                    orderby (string)xelem.Attribute("Sort")
                    select xelem;

                foreach (XElement xElem in xOptGroups)
                {
                    // Sort, Name and Rule are required here, unlike in GetOptGroup where missing
                    // ones become null.
                    OptGroupDto optgroup = new OptGroupDto(xElem.Attribute("Sort").Value,
                        xElem.Attribute("Name").Value,
                        xElem.Attribute("Rule").Value,
                        bool.Parse(xElem.Attribute("MultiSel")?.Value),
                        bool.Parse(xElem.Attribute("RequireSel")?.Value));

                    // Unlike the by-code lookups, groups without a Code are kept, with Code left
                    // unset.
                    var codeAttr = xElem.Attribute("Code");
                    if (codeAttr != null)
                    {
                        optgroup.Code = codeAttr.Value;
                    }

                    // Prefix, Elevations and FloorsFoundations are read whenever present, whatever
                    // files sit in the directory.
                    if (xElem.Attribute("Prefix") != null)
                    {
                        optgroup.Prefix = xElem.Attribute("Prefix")?.Value;
                    }

                    if (xElem.Attribute("Elevations") != null)
                    {
                        optgroup.Elevations =
                            bool.Parse(xElem.Attribute("Elevations")?.Value);
                    }

                    if (xElem.Attribute("FloorsFoundations") != null)
                    {
                        optgroup.FloorsFoundations =
                            bool.Parse(xElem.Attribute("FloorsFoundations")?.Value);
                    }

                    // Selections are built into a separate collection ordered by Code and only
                    // then added to the group's OptSels.
                    ObservableCollection<OptSelDto> combinedOptSels = new ObservableCollection<OptSelDto>();
                    var OptSels = from xOptSel in xElem.Element("OptSels").Elements()
                        orderby (string)xOptSel.Attribute("Code")
                        select xOptSel;
                    foreach (XElement _xElem in OptSels)
                    {
                        OptSelDto optsel = new OptSelDto(_xElem.Attribute("Code").Value,
                            _xElem.Attribute("Name").Value,
                            _xElem.Attribute("Rule").Value,
                            _xElem.Attribute("Abbr").Value,
                            bool.Parse(_xElem.Attribute("IsDefault")?.Value), optgroup);

                        if (_xElem.Attribute("IncludeAllOptSets") != null)
                        {
                            optsel.IncludeAllOptSets =
                                bool.Parse(_xElem.Attribute("IncludeAllOptSets")?.Value);
                        }

                        if (_xElem.Attribute("Number") != null)
                        {
                            optsel.Number = _xElem.Attribute("Number")?.Value;
                        }

                        if (optgroup.RequireSel && optsel.IsDefault)
                        {
                            optgroup.DefaultSel = optsel;
                        }

                        // Matching against SelList compares Code with case-sensitive equality, so
                        // "A1" does not mark "a1".
                        if (SelList != null)
                        {
                            var tmpOptSel = from tmpOS in SelList
                                where tmpOS.Code == optsel.Code
                                select tmpOS;
                            if (tmpOptSel.Any()) optsel.IsSelected = true;
                        }

                        combinedOptSels.Add(optsel);
                    }

                    foreach (var tmpOptSel in combinedOptSels)
                    {
                        optgroup.OptSels.Add(tmpOptSel);
                    }

                    optgroups.Add(optgroup);
                }
            }

            // Each linked group is matched first by Code, then by Name, both case-insensitive;
            // with no match a new group is created and flagged IsLinked.
            if (IncludeLinks)
            {
                foreach (OptionLinkDto ol in optionLinkDao.GetOptionLinks())
                {
                    foreach (OptGroupDto ogLink in ol.OptGroups)
                    {
                        bool ogFound = false;
                        // These queries are lazy and run on Any and First, so groups added by
                        // earlier links are also matched; a group from an earlier link therefore
                        // absorbs the same group from a later one.
                        IEnumerable<OptGroupDto> ogsByName = from ogTmp in optgroups
                            where ogTmp.Name.ToLower() == ogLink.Name.ToLower()
                            select ogTmp;
                        IEnumerable<OptGroupDto> ogsByCode = from ogTmp in optgroups
                            where (string.IsNullOrEmpty(ogTmp.Code) == false &&
                                   ogTmp.Code.ToLower() == ogLink.Code.ToLower())
                            select ogTmp;

                        OptGroupDto og;

                        if (ogsByCode.Any())
                        {
                            og = ogsByCode.First();
                            ogFound = true;
                        }
                        else if (ogsByName.Any())
                        {
                            og = ogsByName.First();
                            ogFound = true;
                        }
                        else
                        {
                            // The new linked group starts with an empty OptSels list and is added
                            // only if at least one selection is moved into it.
                            og = new OptGroupDto(ogLink.Sort, ogLink.Name, ogLink.Rule, ogLink.MultiSel,
                                ogLink.RequireSel, ogLink.DefaultSel, false, "", false, false);

                            og.Code = ogLink.Code;

                            // The link's rule is placed before the group's own rule: link rule "A"
                            // and group rule "B" give "A OR B"; an empty group rule gives just
                            // "A".
                            if (!string.IsNullOrEmpty(ol.Rule))
                            {
                                if (string.IsNullOrEmpty(og.Rule))
                                {
                                    og.Rule = ol.Rule;
                                }
                                else
                                {
                                    og.Rule = ol.Rule + " OR " + og.Rule;
                                }
                            }

                            og.IsLinked = true;
                        }

                        // A linked selection is dropped when its Code equals the Code of any
                        // collected group or of any selection in any collected group, compared
                        // case-insensitively, so local data always wins over linked data.
                        foreach (OptSelDto osLink in ogLink.OptSels)
                        {
                            bool osFound = false;
                            foreach (OptGroupDto tmpOg in optgroups)
                            {
                                if ((string.IsNullOrEmpty(tmpOg.Code) == false &&
                                     tmpOg.Code.ToLower() == osLink.Code.ToLower()))
                                {
                                    osFound = true;
                                    break;
                                }

                                IEnumerable<OptSelDto> osS = from osTmp in tmpOg.OptSels
                                    where osTmp.Code.ToLower() == osLink.Code.ToLower()
                                    select osTmp;
                                if (osS.Any())
                                {
                                    osFound = true;
                                    break;
                                }
                            }

                            // The linked selection object itself is moved into og and changed in
                            // place; its OptGroup is pointed at og.
                            if (!(osFound))
                            {
                                osLink.OptGroup = og;
                                // A linked selection that joins a local group loses its default
                                // flag, so it cannot replace the local group's DefaultSel choice.
                                if (!og.IsLinked && osLink.IsDefault)
                                    osLink.IsDefault = false;

                                // Because osLink.OptGroup is now og, the link rule is put before
                                // the selection's rule only when it joins a group that is not
                                // IsLinked; selections in a new linked group rely on the group
                                // rule, which already carries it.
                                if (!string.IsNullOrEmpty(ol.Rule) && !osLink.OptGroup.IsLinked)
                                {
                                    if (string.IsNullOrEmpty(osLink.Rule))
                                    {
                                        osLink.Rule = ol.Rule;
                                    }
                                    else
                                    {
                                        osLink.Rule = ol.Rule + " OR " + osLink.Rule;
                                    }
                                }

                                og.OptSels.Add(osLink);

                                // Linked selections are matched against SelList with the same
                                // case-sensitive Code equality as local ones.
                                if (SelList != null)
                                {
                                    var tmpOptSel = from tmpOS in SelList
                                        where tmpOS.Code == osLink.Code
                                        select tmpOS;
                                    if (tmpOptSel.Any())
                                    {
                                        osLink.IsSelected = true;
                                    }
                                }
                            }
                        }

                        // Only new groups that gained selections are added; groups found by code
                        // or name are already in the list.
                        if (!ogFound && og.OptSels.Count > 0)
                            optgroups.Add(og);
                    }
                }
            }

            // The final list is sorted again by the Sort string so that appended linked groups
            // fall into place.
            return new List<OptGroupDto>(optgroups.OrderBy(og => og.Sort).ToList<OptGroupDto>());
        }

        /// <summary>
        /// Loads the configured file with no selection list and merges linked groups.
        /// </summary>
        public IList<OptGroupDto> GetOptGroups()
        {
            return GetOptGroups(null, null, true);
        }

        #endregion

        #region Add Methods

        /// <summary>
        /// Appends a new group element with an empty OptSels child to the configured file and saves
        /// it; returns false only when validation fails.
        /// </summary>
        public bool AddOptGroup(OptGroupDto og)
        {
            // The file is created first so the directory scan and validation below find it.
            garbeRenXmlService.CreateNewFileIfDontExist(garberenXmlPath);
            bool getsPrefix = false;
            // Prefix attributes are written only when some file in the same directory has the
            // extension ".rvt", compared case-sensitively, so ".RVT" does not count.
            FileInfo finfo = new FileInfo(garberenXmlPath);
            FileInfo[] files = finfo.Directory.GetFiles();
            foreach (FileInfo file in files)
            {
                if (file.Extension == ".rvt")
                {
                    getsPrefix = true;
                    break;
                }
            }

            // This call passes true for the third argument, unlike the read, edit and delete
            // paths, which pass false.
            if (!garbeRenXmlService.ValRootElem(garberenXmlPath, "OptGroups", true))
                return false;

            XDocument xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);

            XElement xOptGroup = new XElement("OptGroup");
            xOptGroup.Add(new XAttribute("Sort", og.Sort));
            xOptGroup.Add(new XAttribute("Name", og.Name));
            xOptGroup.Add(new XAttribute("Code", og.Code));
            xOptGroup.Add(new XAttribute("Rule", og.Rule));

            // RequireSel is written as false whatever og.RequireSel holds; a new group has no
            // selections yet, and EditOptGroup is what later sets RequireSel and the default
            // selection.
            xOptGroup.Add(new XAttribute("MultiSel", og.MultiSel));
            xOptGroup.Add(new XAttribute("RequireSel", false));
            // Prefix is left out when null, while Elevations and FloorsFoundations are always
            // written in this case.
            if (getsPrefix)
            {
                if (og.Prefix != null)
                {
                    xOptGroup.Add(new XAttribute("Prefix", og.Prefix));
                }

                xOptGroup.Add(new XAttribute("Elevations", og.Elevations));
                xOptGroup.Add(new XAttribute("FloorsFoundations", og.FloorsFoundations));
            }

            xOptGroup.Add(new XElement("OptSels"));
            xdoc.Root.Element("OptGroups").Add(xOptGroup);

            garbeRenXmlService.SaveXdoc(xdoc, garberenXmlPath);

            return true;
        }

        /// <summary>
        /// Finds every group whose Name equals og.Name, case-insensitively, and overwrites its
        /// attributes and default flags from tog; returns true even when no group matches.
        /// </summary>
        public bool EditOptGroup(OptGroupDto og, OptGroupDto tog)
        {
            if (!garbeRenXmlService.ValRootElem(garberenXmlPath, "OptGroups", false))
                return false;
            XDocument xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);

            var xOptGroups = from xelem in xdoc.Root.Element("OptGroups")
                .Elements("OptGroup")
                where xelem.Attribute("Name").Value.ToLower() == og.Name.ToLower()
                select xelem;

            // The matches are copied to a list before the loop, so the list holds the elements
            // found by the old name even as Name is rewritten.
            var xOptGroupList = xOptGroups.ToList<XElement>();


            // The same .rvt scan as in AddOptGroup decides whether Prefix, Elevations and
            // FloorsFoundations are written.
            bool getsPrefix = false;
            FileInfo finfo = new FileInfo(garberenXmlPath);
            FileInfo[] files = finfo.Directory.GetFiles();
            foreach (FileInfo file in files)
            {
                if (file.Extension == ".rvt")
                {
                    getsPrefix = true;
                    //OG has by reference been updated with the Prefix/Elevation/Floors
                    //These properties would be overwritten with the below, so update
                    //og with the incoming properties.
                    og.Prefix = tog.Prefix;
                    og.Elevations = tog.Elevations;
                    og.FloorsFoundations = tog.FloorsFoundations;
                    break;
                }
            }

            // Sort, Name, Rule, MultiSel and RequireSel must already exist on the element, since
            // their Value is set directly; bool.ToString writes "True" or "False", which
            // bool.Parse reads back.
            foreach (XElement xOptGroup in xOptGroupList)
            {
                xOptGroup.Attribute("Sort").Value = tog.Sort;
                xOptGroup.Attribute("Name").Value = tog.Name;
                xOptGroup.Attribute("Rule").Value = tog.Rule;
                xOptGroup.Attribute("MultiSel").Value = tog.MultiSel.ToString();
                xOptGroup.Attribute("RequireSel").Value = tog.RequireSel.ToString();
                // Older groups with no Code attribute get one added.
                var codeAttr = xOptGroup.Attribute("Code");
                if (codeAttr == null)
                    xOptGroup.Add(new XAttribute("Code", tog.Code));
                else
                    xOptGroup.Attribute("Code").Value = tog.Code;

                // An existing Prefix is set to tog.Prefix, and SetAttributeValue removes it when
                // tog.Prefix is null; a missing Prefix is added only when tog.Prefix is not null.
                if (getsPrefix)
                {
                    if (xOptGroup.Attribute("Prefix") != null)
                        xOptGroup.SetAttributeValue("Prefix", tog.Prefix);
                    else if (tog.Prefix != null)
                        xOptGroup.Add(new XAttribute("Prefix", tog.Prefix));

                    if (xOptGroup.Attribute("Elevations") != null)
                        xOptGroup.Attribute("Elevations").Value =
                            tog.Elevations.ToString();
                    else
                        xOptGroup.Add(new XAttribute("Elevations", tog.Elevations));

                    if (xOptGroup.Attribute("FloorsFoundations") != null)
                        xOptGroup.Attribute("FloorsFoundations").Value =
                            tog.FloorsFoundations.ToString();
                    else
                        xOptGroup.Add(new XAttribute("FloorsFoundations",
                            tog.FloorsFoundations));
                }

                // Each OptSel needs an IsDefault attribute; when RequireSel is true,
                // tog.DefaultSel must be non-null, and its Code is compared with case-sensitive
                // equality.
                foreach (XElement xOptSel in xOptGroup.Element("OptSels").Elements())
                {
                    if (!(Convert.ToBoolean(tog.RequireSel)))
                    {
                        // There is no default since RequireSel is Unchecked
                        xOptSel.Attribute("IsDefault").Value = "False";
                    }
                    else
                    {
                        // RequireSel is Checked, so check for Default OptSel
                        if (xOptSel.Attribute("Code").Value == tog.DefaultSel.Code)
                        {
                            // The chosen default has its Rule cleared, so it no longer carries a
                            // condition of its own.
                            xOptSel.Attribute("IsDefault").Value = "True";
                            xOptSel.Attribute("Rule").Value = "";
                        }
                        else
                        {
                            xOptSel.Attribute("IsDefault").Value = "False";
                        }
                    }
                }
            }

            // The whole document is saved back to the configured file.
            garbeRenXmlService.SaveXdoc(xdoc, garberenXmlPath);
            return true;
        }

        #endregion

        #region Delete Methods

        /// <summary>
        /// Removes every group whose Name equals og.Name, case-insensitively, and saves; returns
        /// true even when none matched.
        /// </summary>
        public bool DelOptGroup(OptGroupDto og)
        {
            if (!garbeRenXmlService.ValRootElem(garberenXmlPath, "OptGroups", false))
                return false;
            XDocument xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);

            var xOptGroups = from xelem in xdoc.Root.Element("OptGroups")
                .Elements("OptGroup")
                where xelem.Attribute("Name").Value.ToLower() == og.Name.ToLower()
                select xelem;
            // The matches are materialized first so that removing elements does not disturb the
            // enumeration of the lazy query.
            var xOptGroupList = xOptGroups.ToList<XElement>();

            foreach (XElement xOptGroup in xOptGroupList)
            {
                xOptGroup.Remove();
            }

            garbeRenXmlService.SaveXdoc(xdoc, garberenXmlPath);

            return true;
        }

        #endregion

        /// <summary>
        /// Looks up a group by the Name of og, case-insensitively, in the file at path, or in the
        /// configured file when path is null or empty, and returns the first match or null.
        /// </summary>
        public OptGroupDto GetOptGroup(string path, OptGroupDto og, bool IncludeLinks)
        {
            if (string.IsNullOrEmpty(path))
            {
                path = garberenXmlPath;
            }

            if (!garbeRenXmlService.ValRootElem(path, "OptGroups", false))
                return null;
            XDocument xdoc = garbeRenXmlService.GetXdoc(path);

            var xOptGroups = from xelem in xdoc.Root.Element("OptGroups")
                .Elements("OptGroup")
                where xelem.Attribute("Name").Value.ToLower() == og.Name.ToLower()
                select xelem;
            var xOptGroupList = xOptGroups.ToList<XElement>();

            // With several groups of the same name, only the first in document order is returned.
            if (xOptGroupList.Count > 0)
            {
                XElement xOptGroup = xOptGroupList[0];
                // Missing Sort, Name, Rule, Code, Abbr attributes become null here, but MultiSel,
                // RequireSel and IsDefault must still parse as booleans.
                OptGroupDto xOptGroupDto = new OptGroupDto(xOptGroup.Attribute("Sort")?.Value,
                    xOptGroup.Attribute("Name")?.Value,
                    xOptGroup.Attribute("Rule")?.Value,
                    bool.Parse(xOptGroup.Attribute("MultiSel")?.Value),
                    bool.Parse(xOptGroup.Attribute("RequireSel")?.Value));

                var codeAttr = xOptGroup.Attribute("Code");
                if (codeAttr != null)
                {
                    xOptGroupDto.Code = codeAttr.Value;
                }

                foreach (XElement xOptSel in xOptGroup.Element("OptSels").Elements())
                {
                    OptSelDto xOptSelDto = new OptSelDto(
                        xOptSel.Attribute("Code")?.Value,
                        xOptSel.Attribute("Name")?.Value,
                        xOptSel.Attribute("Rule")?.Value,
                        xOptSel.Attribute("Abbr")?.Value,
                        bool.Parse(xOptSel.Attribute("IsDefault")?.Value), xOptGroupDto);

                    if (xOptSel.Attribute("Number") != null)
                    {
                        xOptSelDto.Number = xOptSel.Attribute("Number")?.Value;
                    }

                    xOptGroupDto.OptSels.Add(xOptSelDto);

                    if (xOptGroupDto.RequireSel && xOptSelDto.IsDefault)
                    {
                        xOptGroupDto.DefaultSel = xOptSelDto;
                    }
                }

                return xOptGroupDto;
            }
            else
            {
                // Each linked file is searched with IncludeLinks false, so only one level of links
                // is followed and the first hit is returned.
                if (IncludeLinks)
                {
                    // Links come from the file at path, which defaults to the configured file.
                    foreach (OptionLinkDto ol in optionLinkDao.GetOptionLinks(path))
                    {
                        OptGroupDto xOptGroupDto = GetOptGroup(ol.FilePath, og, false);
                        if (xOptGroupDto != null)
                            return xOptGroupDto;
                    }
                }

                return null;
            }
        }


        #region Prefix Option Group Methods

        /// <summary>
        /// Returns the first group in the configured file whose Prefix attribute equals prefix,
        /// case-insensitively, with its selections.
        /// </summary>
        public OptGroupDto GetOptGroupByPrefix(string prefix, bool IncludeLinks)
        {
            if (!garbeRenXmlService.ValRootElem(garberenXmlPath, "OptGroups", false))
                return null;

            XDocument xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);

            // Find the OptGroup that has a matching Prefix
            foreach (XElement xelem in xdoc.Root.Element("OptGroups").Elements())
            {
                // Groups without a Prefix attribute are skipped.
                var prefixAttr = xelem.Attribute("Prefix");
                if (prefixAttr == null ||
                    !prefixAttr.Value.Equals(prefix, StringComparison.OrdinalIgnoreCase)) continue;

                // Create the new OptGroup in memory
                OptGroupDto optgroup = new OptGroupDto(xelem.Attribute("Sort")?.Value,
                    xelem.Attribute("Name")?.Value,
                    xelem.Attribute("Rule")?.Value,
                    bool.Parse(xelem.Attribute("MultiSel")?.Value),
                    bool.Parse(xelem.Attribute("RequireSel")?.Value),
                    null, true, xelem.Attribute("Prefix")?.Value, false, false);

                // Prefix is set again from the stored attribute, so its casing follows the file,
                // not the argument.
                optgroup.Prefix = prefixAttr.Value;

                // Create the new OptSel in memory
                foreach (XElement xOptSel in xelem.Element("OptSels").Elements())
                {
                    OptSelDto optsel = new OptSelDto(xOptSel.Attribute("Code")?.Value,
                        xOptSel.Attribute("Name")?.Value,
                        xOptSel.Attribute("Rule")?.Value,
                        xOptSel.Attribute("Abbr")?.Value,
                        bool.Parse(xOptSel.Attribute("IsDefault")?.Value), optgroup);

                    if (xOptSel.Attribute("Number") != null)
                    {
                        optsel.Number = xOptSel.Attribute("Number")?.Value;
                    }

                    optgroup.OptSels.Add(optsel);

                    if (optgroup.RequireSel && optsel.IsDefault)
                    {
                        optgroup.DefaultSel = optsel;
                    }
                }

                return optgroup;
            }

            // Linked files listed in the configured file are searched one level deep, and the
            // first non-null result wins.
            if (IncludeLinks)
            {
                foreach (OptionLinkDto ol in optionLinkDao.GetOptionLinks(garberenXmlPath))
                {
                    OptGroupDto og = GetOptGroupByCode(ol.FilePath, prefix, false);
                    if (og != null)
                        return og;
                }
            }

            return null;
        }

        /// <summary>
        /// Returns true when a group other than the named one is flagged with Elevations true, and
        /// false when none is or the file fails validation.
        /// </summary>
        public bool CheckDuplicateElevationOptGroup(string name)
        {
            if (!garbeRenXmlService.ValRootElem(garberenXmlPath, "OptGroups", false))
                return false;

            XDocument xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);

            // Find another OptGroup that is flagged for Elevations
            foreach (XElement xelem in xdoc.Root.Element("OptGroups").Elements())
            {
                var nameAttr = xelem.Attribute("Name");
                // The named group itself is skipped by a case-insensitive comparison: with groups
                // A, flagged, and B, not flagged, name "A" gives false and name "B" gives true.
                if (nameAttr == null ||
                    System.String.Equals(nameAttr.Value, name, System.StringComparison.OrdinalIgnoreCase))
                    continue;

                var elevationsAttr = xelem.Attribute("Elevations");
                // Convert.ToBoolean accepts "True" or "False" in any casing and throws a
                // FormatException for other text.
                if (elevationsAttr == null || !Convert.ToBoolean(elevationsAttr.Value)) continue;

                return true;
            }

            return false;
        }

        #endregion

        /// <summary>
        /// Each dependency is required and a null one throws ArgumentNullException; an empty path
        /// is accepted here.
        /// </summary>
        public OptGroupDao(string garberensXmlPath, IOptionLinkDao optionLinkDao,
            IGarbeRenXmlService garbeRenXmlService)
        {
            garberenXmlPath = garberensXmlPath ??
                             throw new ArgumentNullException("garberensXmlPath",
                                 "GarberensXmlPath cannot be null.");
            this.optionLinkDao = optionLinkDao ??
                                 throw new ArgumentNullException("optionLinkDao",
                                     "OptionLinkDao cannot be null.");
            this.garbeRenXmlService = garbeRenXmlService ??
                                     throw new ArgumentNullException("garbeRenXmlService",
                                         "GarbeRenXmlService cannot be null.");
        }
    }
}
