/*
 * Reads, adds, edits and deletes option selections stored as OptSel elements under
 * OptGroups/OptGroup/OptSels in garberen XML files, turning each one into an OptSelDto that
 * carries an OptGroupDto built from its parent OptGroup element. Lookups by code, name,
 * abbreviation or number search one file and, when asked, then each file returned by the
 * option-link DAO, only one level deep, and return the first hit. Add, edit and delete all act on
 * the path given to the constructor: pass the XML service's OptGroups root check, load the
 * XDocument, change it in memory, then save it back through the same service. A file with the .rvt
 * extension in the same folder decides whether Number attributes are written. Extra selections for
 * an option set are derived from the groups returned by the group DAO.
 */
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace GarbeRen.DataIsolation.DAOs
{
    /// <summary>
    /// Data-access object for option selections held in OptSel elements under
    /// OptGroups/OptGroup/OptSels in garberen XML files. Lookups can also fall through to files
    /// reached through option links.
    /// </summary>
    public class OptSelDao : IOptSelDao, IDataAccessObject
    {
        /// <summary>
        /// Default file for path-based reads when the given path is null or empty, and the only
        /// file that AddOptSel, EditOptSel, DelOptSel and GetOptSels read or write.
        /// </summary>
        private readonly String garberenXmlPath;
        /// <summary>
        /// Supplies the linked files that lookups fall through to when includeLinks is true.
        /// </summary>
        private readonly IOptionLinkDao optionLinkDao;
        /// <summary>
        /// Used only by GetExtraOptSels, which reads every group together with its selections from
        /// it.
        /// </summary>
        private readonly IOptGroupDao optGroupDao;
        /// <summary>
        /// Every file existence, root check, load and save in this class goes through this service.
        /// </summary>
        private readonly IGarbeRenXmlService garbeRenXmlService;

        /// <summary>
        /// The garberen file path serves as this DAO's database identifier.
        /// </summary>
        public String getDatabaseIdentifier()
        {
            return garberenXmlPath;
        }

        /// <inheritdoc/>
        public OptSelDto GetOptSel(XDocument xdoc, OptSelDto osTmp)
        {
            return GetOptSel(xdoc, osTmp, true);
        }

        /// <summary>
        /// Looks up a selection by code in an already loaded document. Links are read from the
        /// document itself, but each linked file is searched through the path overload with
        /// includeLinks set to false.
        /// </summary>
        public OptSelDto GetOptSel(XDocument xdoc, OptSelDto osTmp, bool includeLinks)
        {
            if (xdoc == null)
            {
                throw new ArgumentNullException("xdoc", "XDocument cannot be null.");
            }

            if (osTmp == null)
            {
                throw new ArgumentNullException("osTmp", "OptSel cannot be null.");
            }

            try
            {
                // When the root has no OptGroups child this returns null at once, so the linked
                // files are not searched in that case either.
                var xOg = xdoc.Root.Elements().Where(xElem => xElem.Name == "OptGroups");
                if (!xOg.Any())
                {
                    return null;
                }

                var groups = xdoc.Root.Element("OptGroups").Elements("OptGroup");
                if (groups.Any())
                {
                    // Groups and their selections are walked in document order and the first code
                    // match wins, so a code repeated in two groups always resolves to the earlier
                    // group.
                    foreach (var xg in groups)
                    {
                        foreach (var xelemSel in xg.Element("OptSels").Elements())
                        {
                            // The string cast yields null for a missing Code attribute, so such
                            // elements never equal a non-null code. The comparison ignores case:
                            // "ab1" matches an element whose Code is "AB1".
                            if (!string.Equals((string)xelemSel.Attribute("Code"), osTmp.Code, StringComparison.OrdinalIgnoreCase))
                            {
                                continue;
                            }
                            return CreateOptSelFromXmlElement(xelemSel, xg);
                        }
                    }
                }

                // Passing false on the recursive call keeps the search one level deep, so two
                // files that link to each other cannot recurse without end.
                if (includeLinks)
                {
                    IEnumerable<OptionLinkDto> optionLinks = optionLinkDao.GetOptionLinks(xdoc);
                    foreach (OptionLinkDto link in optionLinks)
                    {
                        OptSelDto osi = GetOptSel(link.FilePath, osTmp, false);
                        if (osi != null)
                        {
                            return osi;
                        }
                    }
                }

                return null;
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Turns one OptSel element and its parent OptGroup element into DTOs. MultiSel and
        /// RequireSel on the group and IsDefault on the selection are required: bool.Parse throws
        /// on a missing value, which arrives as null, and on any text other than true or false,
        /// where case and surrounding whitespace are ignored. Group Code, IncludeAllOptSets and
        /// Number are optional and are set only when the attribute exists.
        /// </summary>
        private OptSelDto CreateOptSelFromXmlElement(XElement xelemSel, XElement xg)
        {
            if (xelemSel == null)
            {
                throw new ArgumentNullException("xelemSel", "XElement for OptSel cannot be null.");
            }

            if (xg == null)
            {
                throw new ArgumentNullException("xg", "XElement for OptGroup cannot be null.");
            }

            var og = new OptGroupDto(
                xg.Attribute("Sort")?.Value,
                xg.Attribute("Name")?.Value,
                xg.Attribute("Rule")?.Value,
                bool.Parse(xg.Attribute("MultiSel")?.Value),
                bool.Parse(xg.Attribute("RequireSel")?.Value)
            );
            var ogCodeAttr = xg.Attribute("Code");
            if (ogCodeAttr != null) og.Code = ogCodeAttr.Value;

            var osi = new OptSelDto(
                xelemSel.Attribute("Code")?.Value,
                xelemSel.Attribute("Name")?.Value,
                xelemSel.Attribute("Rule")?.Value,
                xelemSel.Attribute("Abbr")?.Value,
                bool.Parse(xelemSel.Attribute("IsDefault")?.Value),
                og
            );
            var optSelAllOptSetsAttr = xelemSel.Attribute("IncludeAllOptSets");
            // The value is parsed, not compared as text, so both "true" as written by AddOptSel
            // and "True" as written by EditOptSel read back as true.
            if (optSelAllOptSetsAttr != null) osi.IncludeAllOptSets = bool.Parse(optSelAllOptSetsAttr.Value);
            var numberAttr = xelemSel.Attribute("Number");
            if (numberAttr != null) osi.Number = numberAttr.Value;
            return osi;
        }

        /// <inheritdoc/>
        public OptSelDto GetOptSel(string path, OptSelDto osTmp)
        {
            return GetOptSel(path, osTmp, true);
        }

        /// <summary>
        /// Path-based lookup by code. It has the same search order as the document overload and
        /// also turns every exception into null, but it reads the file through the XML service and
        /// takes the links from the path.
        /// </summary>
        public OptSelDto GetOptSel(string path, OptSelDto osTmp, bool includeLinks)
        {
            if (osTmp == null)
            {
                throw new ArgumentNullException("osTmp", "OptSel cannot be null.");
            }

            // A null or empty path falls back to the garberen file this DAO was built with.
            if (string.IsNullOrEmpty(path))
            {
                path = garberenXmlPath;
            }

            try
            {
                // A failed OptGroups root check returns null before any link is consulted.
                if (!garbeRenXmlService.ValRootElem(path, "OptGroups"))
                    return null;

                XDocument xdoc = garbeRenXmlService.GetXdoc(path);

                IEnumerable<XElement> groups = xdoc.Root.Element("OptGroups").Elements("OptGroup");

                foreach (var xg in groups)
                {
                    foreach (var xelemSel in xg.Element("OptSels").Elements())
                    {
                        // Elements without a Code attribute are skipped, and the comparison
                        // ignores case.
                        var codeAttr = xelemSel.Attribute("Code");
                        if (codeAttr != null && string.Equals(codeAttr.Value, osTmp.Code, StringComparison.OrdinalIgnoreCase))
                        {
                            return CreateOptSelFromXmlElement(xelemSel, xg);
                        }
                    }
                }

                // The linked files are searched in the order the link DAO returns them. Each is
                // searched without its own links, and the first non-null result is returned.
                if (includeLinks)
                {
                    IEnumerable<OptionLinkDto> optionLinks = optionLinkDao.GetOptionLinks(path);
                    foreach (OptionLinkDto link in optionLinks)
                    {
                        OptSelDto osi = GetOptSel(link.FilePath, osTmp, false);
                        if (osi != null) return osi;
                    }
                }

                // nothing found
                return null;

            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Appends a new OptSel to the first group whose Name equals os.OptGroup.Name exactly, case
        /// included. It returns false when the root check fails or no group has that name, and true
        /// after saving.
        /// </summary>
        public bool AddOptSel(OptSelDto os)
        {
            // The file is created first so that adding to a new garberen works. The root check
            // then runs with its extra flag set to true.
            garbeRenXmlService.CreateNewFileIfDontExist(garberenXmlPath);

            // Selections get a Number attribute only when the folder holding the garberen file
            // also contains a file with the ".rvt" extension. The comparison is case-sensitive, so
            // ".RVT" is not counted.
            bool projectOpen = false;
            FileInfo fi = new(garberenXmlPath);
            // Only the files directly in the folder of the garberen file are listed; subfolders
            // are not searched.
            foreach (FileInfo fix in fi.Directory.GetFiles())
            {
                if (fix.Extension == ".rvt")
                {
                    projectOpen = true;
                    break;
                }
            }

            // getting xml document
            if (!garbeRenXmlService.ValRootElem(garberenXmlPath, "OptGroups", true))
            {
                return false;
            }
            XDocument xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);

            // finding OptGroups by os attribute values
            List<XElement> ogs = xdoc.Root.Element("OptGroups").Elements().Where(xe => xe.Attribute("Name").Value == os.OptGroup.Name).ToList();
            if (ogs.Count < 1)
            {
                return false;
            }

            // creating and setting OptSels
            XElement xSel = new("OptSel");
            xSel.Add(new XAttribute("Code", os.Code));
            xSel.Add(new XAttribute("Name", os.Name));
            xSel.Add(new XAttribute("Rule", os.Rule));
            xSel.Add(new XAttribute("Abbr", os.Abbr));
            // A bool value is written as "true" or "false" in lower case, which the
            // case-insensitive check in GetDefaultOptSetOptSels accepts.
            xSel.Add(new XAttribute("IncludeAllOptSets", os.IncludeAllOptSets));
            // A new selection is always stored with IsDefault false, whatever os.IsDefault holds.
            xSel.Add(new XAttribute("IsDefault", false));
            // Number is written only when a project file sits beside the garberen and the
            // selection has a number; otherwise the attribute is left out.
            if (projectOpen && os.Number != null)
            {
                xSel.Add(new XAttribute("Number", os.Number));
            }

            // Only the first group with the matching name receives the element. It is added after
            // any existing selections, so document order and first-match lookups favour the older
            // entries.
            ogs[0].Element("OptSels").Add(xSel);

            // saving xml document
            garbeRenXmlService.SaveXdoc(xdoc, garberenXmlPath);

            return true;
        }

        /// <summary>
        /// Replaces the data of every OptSel whose Code matches os.Code, ignoring case, with the
        /// values of tos. When the group names held by os and tos are equal, the element is updated
        /// in place; otherwise it is removed and re-created under the first group named
        /// tos.OptGroup.Name.
        /// </summary>
        public bool EditOptSel(OptSelDto os, OptSelDto tos)
        {
            // getting xml document
            if (!garbeRenXmlService.ValRootElem(garberenXmlPath, "OptGroups"))
            {
                return false;
            }
            XDocument xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);

            // finding OptSels by os attribute values
            List<XElement> osels = xdoc.Root.Element("OptGroups").Elements("OptGroup").Elements("OptSels").Elements("OptSel").Where(xelem => xelem.Attribute("Code").Value.ToLower() == os.Code.ToLower()).ToList();


            bool projectOpen = false;
            FileInfo fi = new(garberenXmlPath);
            foreach (FileInfo fix in fi.Directory.GetFiles())
            {
                if (fix.Extension == ".rvt")
                {
                    projectOpen = true;
                    break;
                }
            }

            foreach (XElement xOptSel in osels)
            {
                // since optgroupnames are essentially the same, I opted to do a check here since it's both faster and
                // easier to manage in code, however, at some point, xPaths may be a better idea to prevent the
                // edge case that there are two identical values in this field, since it technically is acceptable
                // it isn't recommended
                if (os.OptGroup.Name == tos.OptGroup.Name)
                {
                    xOptSel.Attribute("Code").Value = tos.Code;
                    xOptSel.Attribute("Name").Value = tos.Name;
                    // Editing in place leaves the existing IsDefault attribute as it is; only the
                    // move branch writes tos.IsDefault.
                    xOptSel.Attribute("Rule").Value = tos.Rule;
                    xOptSel.Attribute("Abbr").Value = tos.Abbr;
                    if (xOptSel.Attribute("IncludeAllOptSets") != null)
                    {
                        // Written with ToString, so the stored text is "True" or "False". Both
                        // GetDefaultOptSetOptSels and bool.Parse read it without regard to case.
                        xOptSel.Attribute("IncludeAllOptSets").Value = tos.IncludeAllOptSets.ToString();
                    }
                    else
                    {
                        xOptSel.Add(new XAttribute("IncludeAllOptSets", tos.IncludeAllOptSets));
                    }

                    // Number is written only when a project file sits beside the garberen and tos
                    // has a number; otherwise any existing Number is left untouched.
                    if (projectOpen && tos.Number != null)
                    {
                        if (xOptSel.Attribute("Number") != null)
                        {
                            xOptSel.Attribute("Number").Value = tos.Number;
                        }
                        else
                        {
                            xOptSel.Add(new XAttribute("Number", tos.Number));
                        }
                    }
                }
                else
                {
                    // The element is removed only from the in-memory document. If no target group
                    // is found, the method returns false before saving, so the file on disk keeps
                    // the selection where it was.
                    xOptSel.Remove();
                    // finding OptGroups by os attribute values
                    List<XElement> ogs = xdoc.Root.Element("OptGroups").Elements().Where(xe => xe.Attribute("Name").Value == tos.OptGroup.Name).ToList();
                    if (ogs.Count < 1)
                    {
                        return false;
                    }

                    // creating and adding OptSel
                    XElement xSel = new("OptSel");
                    xSel.Add(new XAttribute("Code", tos.Code));
                    xSel.Add(new XAttribute("Name", tos.Name));
                    xSel.Add(new XAttribute("Rule", tos.Rule));
                    xSel.Add(new XAttribute("Abbr", tos.Abbr));
                    if (xSel.Attribute("IncludeAllOptSets") != null)
                    {
                        xSel.Attribute("IncludeAllOptSets").Value = tos.IncludeAllOptSets.ToString();
                    }
                    else
                    {
                        xSel.Add(new XAttribute("IncludeAllOptSets", tos.IncludeAllOptSets));
                    }
                    xSel.Add(new XAttribute("IsDefault", tos.IsDefault));

                    if (projectOpen && tos.Number != null)
                    {
                        try
                        {
                            // A freshly built element has no Number attribute, so this assignment
                            // throws and the catch below adds the attribute instead.
                            xSel.Attribute("Number").Value = tos.Number;
                        }
                        catch
                        {
                            xSel.Add(new XAttribute("Number", tos.Number));
                        }
                    }

                    // The moved selection goes after the existing selections of the first group
                    // with the target name.
                    ogs[0].Element("OptSels").Add(xSel);
                }
            }

            // saving xml document
            garbeRenXmlService.SaveXdoc(xdoc, garberenXmlPath);

            return true;
        }

        /// <summary>
        /// Removes only the first OptSel, in document order, whose Code matches os.Code ignoring
        /// case. It returns false without saving when the root check fails or no element matches.
        /// </summary>
        public bool DelOptSel(OptSelDto os)
        {
            // getting xml document
            if (!garbeRenXmlService.ValRootElem(garberenXmlPath, "OptGroups"))
            {
                return false;
            }
            XDocument xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);

            // finding OptSels by os attribute values
            List<XElement> osels = xdoc.Root.Element("OptGroups").Elements("OptGroup").Elements("OptSels").Elements("OptSel").Where(xelem => string.Equals((string)xelem.Attribute("Code"), os.Code, StringComparison.OrdinalIgnoreCase)).ToList();

            if (osels.Count < 1)
            {
                return false;
            }

            // delete OptSel
            osels[0].Remove();

            // saving xml document
            garbeRenXmlService.SaveXdoc(xdoc, garberenXmlPath);

            return true;
        }

        /// <summary>
        /// Finds the first selection whose Name equals osTmp.Name ignoring case, then tries the
        /// linked files one level deep. Unlike the code lookups there is no catch, so a missing
        /// OptSels element or a bad boolean attribute throws to the caller. osTmp.Name must be
        /// non-null.
        /// </summary>
        public OptSelDto GetOptSelByName(string path, OptSelDto osTmp, Boolean includeLinks)
        {
            // getting xml document
            if (!garbeRenXmlService.ValRootElem(path, "OptGroups"))
            {
                return null;
            }

            if (string.IsNullOrEmpty(path))
            {
                path = garberenXmlPath;
            }

            // getting xml document
            XDocument xdoc = garbeRenXmlService.GetXdoc(path);

            // finding OptSels by os attribute values
            IEnumerable<XElement> groups = xdoc.Root.Element("OptGroups").Elements("OptGroup");
            if (groups.Any())
            {
                foreach (XElement xg in groups)
                {
                    foreach (var xelemSel in xg.Element("OptSels").Elements())
                    {
                        // Elements without a Name attribute give null here and never match.
                        if (xelemSel.Attribute("Name")?.Value?.ToLower() == osTmp.Name.ToLower())
                        {
                            // osog creation
                            OptGroupDto og = new(
                                xg.Attribute("Sort")?.Value,
                                xg.Attribute("Name")?.Value,
                                xg.Attribute("Rule")?.Value,
                                bool.Parse(xg.Attribute("MultiSel")?.Value),
                                bool.Parse(xg.Attribute("RequireSel")?.Value)
                            );
                            XAttribute ogCodeAttr = xg.Attribute("Code");
                            if (ogCodeAttr != null) og.Code = ogCodeAttr.Value;
                            // osi creation
                            OptSelDto osi = new(
                                xelemSel.Attribute("Code")?.Value,
                                xelemSel.Attribute("Name")?.Value,
                                xelemSel.Attribute("Rule")?.Value,
                                xelemSel.Attribute("Abbr")?.Value,
                                bool.Parse(xelemSel.Attribute("IsDefault")?.Value),
                                og
                            );
                            if (xelemSel.Attribute("IncludeAllOptSets") != null)
                            {
                                osi.IncludeAllOptSets = bool.Parse(xelemSel.Attribute("IncludeAllOptSets")?.Value);
                            }
                            if (xelemSel.Attribute("Number") != null)
                            {
                                osi.Number = xelemSel.Attribute("Number")?.Value;
                            }
                            return osi;
                        }
                    }
                }
            }

            // find in links
            if (includeLinks)
            {
                IEnumerable<OptionLinkDto> ols = optionLinkDao.GetOptionLinks(path);
                foreach (OptionLinkDto ol in ols)
                {
                    // The recursive call passes false, so links of linked files are not followed.
                    OptSelDto osi = GetOptSelByName(ol.FilePath, osTmp, false);
                    if (osi != null)
                    {
                        return osi;
                    }
                }
            }

            // found nothing
            return null;
        }

        /// <summary>
        /// Finds the first selection whose Abbr equals osTmp.Abbr ignoring case, then tries the
        /// linked files one level deep. Exceptions are not caught here.
        /// </summary>
        public OptSelDto GetOptSelByAbbr(string path, OptSelDto osTmp, bool includeLinks)
        {
            // getting xml document
            if (!garbeRenXmlService.ValRootElem(path, "OptGroups"))
            {
                return null;
            }

            if (String.IsNullOrEmpty(path))
            {
                path = garberenXmlPath;
            }

            // getting xml document
            XDocument xdoc = garbeRenXmlService.GetXdoc(path);

            // finding OptSels by os attribute values
            IEnumerable<XElement> groups = xdoc.Root.Element("OptGroups").Elements("OptGroup");
            if (groups.Any())
            {
                foreach (XElement xg in groups)
                {
                    foreach (var xelemSel in xg.Element("OptSels").Elements())
                    {
                        // Every OptSel scanned before a match must carry an Abbr attribute,
                        // because .Value is read without a null check. osTmp.Abbr must be
                        // non-null.
                        if (xelemSel.Attribute("Abbr").Value.ToLower() == osTmp.Abbr.ToLower())
                        {
                            // osog creation
                            OptGroupDto og = new(
                                xg.Attribute("Sort")?.Value,
                                xg.Attribute("Name")?.Value,
                                xg.Attribute("Rule")?.Value,
                                bool.Parse(xg.Attribute("MultiSel")?.Value),
                                bool.Parse(xg.Attribute("RequireSel")?.Value)
                            );
                            XAttribute ogCodeAttr = xg.Attribute("Code");
                            if (ogCodeAttr != null) og.Code = ogCodeAttr.Value;
                            // osi creation
                            OptSelDto osi = new(
                                xelemSel.Attribute("Code")?.Value,
                                xelemSel.Attribute("Name")?.Value,
                                xelemSel.Attribute("Rule")?.Value,
                                xelemSel.Attribute("Abbr")?.Value,
                                bool.Parse(xelemSel.Attribute("IsDefault")?.Value),
                                og
                            );
                            if (xelemSel.Attribute("IncludeAllOptSets") != null)
                            {
                                osi.IncludeAllOptSets = bool.Parse(xelemSel.Attribute("IncludeAllOptSets")?.Value);
                            }
                            if (xelemSel.Attribute("Number") != null)
                            {
                                osi.Number = xelemSel.Attribute("Number")?.Value;
                            }
                            return osi;
                        }
                    }
                }
            }

            // find in links
            if (includeLinks)
            {
                IEnumerable<OptionLinkDto> ols = optionLinkDao.GetOptionLinks(path);
                foreach (OptionLinkDto ol in ols)
                {
                    OptSelDto osi = GetOptSelByAbbr(ol.FilePath, osTmp, false);
                    if (osi != null)
                    {
                        return osi;
                    }
                }
            }

            // found nothing
            return null;
        }

        /// <summary>
        /// Finds a selection by Number, searching only the groups whose Name equals
        /// osTmp.OptGroup.Name exactly. The same group-name filter applies inside each linked file.
        /// Exceptions are not caught.
        /// </summary>
        public OptSelDto GetOptSelByNumber(string path, OptSelDto osTmp, bool includeLinks)
        {
            // getting xml document
            if (!garbeRenXmlService.ValRootElem(path, "OptGroups"))
            {
                return null;
            }

            if (String.IsNullOrEmpty(path))
            {
                path = garberenXmlPath;
            }

            // getting xml document
            XDocument xdoc = garbeRenXmlService.GetXdoc(path);

            // finding OptSels by os attribute values
            IEnumerable<XElement> groups = xdoc.Root.Element("OptGroups").Elements("OptGroup").Where(xelem => xelem.Attribute("Name")?.Value == osTmp.OptGroup.Name);
            if (groups.Any())
            {
                foreach (XElement xg in groups)
                {
                    foreach (XElement xelemSel in xg.Element("OptSels").Elements())
                    {
                        // Only elements whose serialized text contains "Number=" and whose Number
                        // equals osTmp.Number ignoring case are taken. For example, Number "a12"
                        // matches an element with Number "A12".
                        if (xelemSel.ToString().Contains("Number=") && xelemSel.Attribute("Number")?.Value.ToLower() == osTmp.Number.ToLower())
                        {
                            // osog creation
                            OptGroupDto og = new(
                                xg.Attribute("Sort")?.Value,
                                xg.Attribute("Name")?.Value,
                                xg.Attribute("Rule")?.Value,
                                bool.Parse(xg.Attribute("MultiSel")?.Value),
                                bool.Parse(xg.Attribute("RequireSel")?.Value)
                            );
                            XAttribute ogCodeAttr = xg.Attribute("Code");
                            if (ogCodeAttr != null) og.Code = ogCodeAttr.Value;
                            // osi creation
                            OptSelDto osi = new(
                                xelemSel.Attribute("Code")?.Value,
                                xelemSel.Attribute("Name")?.Value,
                                xelemSel.Attribute("Rule")?.Value,
                                xelemSel.Attribute("Abbr")?.Value,
                                bool.Parse(xelemSel.Attribute("IsDefault")?.Value),
                                og
                            );
                            if (xelemSel.Attribute("IncludeAllOptSets") != null)
                            {
                                osi.IncludeAllOptSets = bool.Parse(xelemSel.Attribute("IncludeAllOptSets")?.Value);
                            }
                            if (xelemSel.Attribute("Number") != null)
                            {
                                osi.Number = xelemSel.Attribute("Number")?.Value;
                            }
                            return osi;
                        }
                    }
                }
            }

            // find in links
            if (includeLinks)
            {
                IEnumerable<OptionLinkDto> ols = optionLinkDao.GetOptionLinks(path);
                foreach (OptionLinkDto ol in ols)
                {
                    // One level of links only, as in the other lookups.
                    OptSelDto osi = GetOptSelByNumber(ol.FilePath, osTmp, false);
                    if (osi != null)
                    {
                        return osi;
                    }
                }
            }

            // found nothing
            return null;
        }

        /// <summary>
        /// Lists the selections in the DAO's own garberen file, optionally followed by those from
        /// linked files whose codes are not yet present.
        /// </summary>
        public IList<OptSelDto> GetOptSels(bool includeLinks)
        {
            // getting xml document
            if (!garbeRenXmlService.ValRootElem(garberenXmlPath, "OptGroups"))
            {
                return null;
            }
            XDocument xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);


            // Sort is compared as text, so "10" orders before "2". Every child of OptGroups is
            // treated as a group here, whatever its element name.
            IOrderedEnumerable<XElement> groups = xdoc.Root.Element("OptGroups").Elements().OrderBy(x => (string)x.Attribute("Sort"));
            if (!groups.Any())
            {
                return null;
            }

            bool projectOpen = false;
            FileInfo fi = new(garberenXmlPath);
            foreach (FileInfo fix in fi.Directory.GetFiles())
            {
                if (fix.Extension == ".rvt")
                {
                    projectOpen = true;
                    break;
                }
            }

            // add all groups and their sels to list as they appear in garberens.xml
            List<OptSelDto> osixs = new();
            // All selections of the DAO's own file are added, duplicates included; only entries
            // from linked files are filtered by code below.
            foreach (XElement xg in groups)
            {
                // osog creation
                OptGroupDto og = new(
                    xg.Attribute("Sort")?.Value,
                    xg.Attribute("Name")?.Value,
                    xg.Attribute("Rule")?.Value,
                    bool.Parse(xg.Attribute("MultiSel")?.Value),
                    bool.Parse(xg.Attribute("RequireSel")?.Value)
                );
                XAttribute ogCodeAttr = xg.Attribute("Code");
                if (ogCodeAttr != null)
                {
                    og.Code = ogCodeAttr.Value;
                }

                foreach (XElement xelemSel in xg.Element("OptSels").Elements())
                {
                    OptSelDto osix = new(
                        xelemSel.Attribute("Code")?.Value,
                        xelemSel.Attribute("Name")?.Value,
                        xelemSel.Attribute("Rule")?.Value,
                        xelemSel.Attribute("Abbr")?.Value,
                        bool.Parse(xelemSel.Attribute("IsDefault")?.Value),
                        og
                    );
                    if (xelemSel.Attribute("IncludeAllOptSets") != null)
                    {
                        osix.IncludeAllOptSets = bool.Parse(xelemSel.Attribute("IncludeAllOptSets")?.Value);
                    }
                    if (xelemSel.Attribute("Number") != null)
                    {
                        osix.Number = xelemSel.Attribute("Number")?.Value;
                    }
                    osixs.Add(osix);
                }
            }

            // add unique optsels from links
            if (includeLinks) {
                IEnumerable<OptionLinkDto> ols = optionLinkDao.GetOptionLinks(garberenXmlPath);
                foreach (OptionLinkDto ol in ols)
                {
                    // A linked file that fails the root check or has no groups is skipped rather
                    // than ending the whole listing.
                    if (!garbeRenXmlService.ValRootElem(ol.FilePath, "OptGroups"))
                    {
                        continue;
                    }
                    XDocument xdocLink = garbeRenXmlService.GetXdoc(ol.FilePath);

                    IOrderedEnumerable<XElement> groupsLink = xdocLink.Root.Element("OptGroups").Elements().OrderBy(x => (string)x.Attribute("Sort"));
                    if (!groupsLink.Any())
                    {
                        continue;
                    }

                    foreach (XElement xg in groupsLink)
                    {
                        // osog creation
                        OptGroupDto og = new(
                            xg.Attribute("Sort")?.Value,
                            xg.Attribute("Name")?.Value,
                            xg.Attribute("Rule")?.Value,
                            bool.Parse(xg.Attribute("MultiSel")?.Value),
                            bool.Parse(xg.Attribute("RequireSel")?.Value)
                        );
                        XAttribute ogCodeAttr = xg.Attribute("Code");
                        if (ogCodeAttr != null)
                        {
                            og.Code = ogCodeAttr.Value;
                        }

                        foreach (XElement xelemSel in xg.Element("OptSels").Elements())
                        {
                            // Every OptSel in a linked file must carry a Code attribute, or
                            // ToLower throws on the null string.
                            string codeLower = ((string)xelemSel.Attribute("Code")).ToLower();
                            // An entry from a link is added only if no collected entry has the
                            // same code ignoring case. The own file's entries come first, so they
                            // win over linked ones, and earlier links win over later ones.
                            if (!osixs.Any(osTmp => osTmp.Code.ToLower() == codeLower))
                            {
                                OptSelDto osix = new(
                                xelemSel.Attribute("Code")?.Value,
                                xelemSel.Attribute("Name")?.Value,
                                xelemSel.Attribute("Rule")?.Value,
                                xelemSel.Attribute("Abbr")?.Value,
                                bool.Parse(xelemSel.Attribute("IsDefault")?.Value),
                                og
                                );
                                if (xelemSel.Attribute("IncludeAllOptSets") != null)
                                {
                                    osix.IncludeAllOptSets = bool.Parse(xelemSel.Attribute("IncludeAllOptSets")?.Value);
                                }
                                if (xelemSel.Attribute("Number") != null)
                                {
                                    osix.Number = xelemSel.Attribute("Number")?.Value;
                                }
                                osixs.Add(osix);
                            }
                        }
                    }
                }
            }

            // sorting optsels into their osogs and return
            List<OptSelDto> osis = new();
            // The final order is by Code alone, compared as text. OrderBy is stable, so entries
            // with equal codes keep the order in which they were collected.
            foreach (OptSelDto osTmp in osixs.OrderBy(x => x.Code))
            {
                osis.Add(osTmp);
            }

            return osis;
        }

        /// <summary>
        /// Collects every selection whose IncludeAllOptSets attribute reads "true" ignoring case,
        /// from one file and optionally from its linked files. Unlike GetOptSels it returns an
        /// empty list on a failed check, and it does not drop duplicate codes.
        /// </summary>
        public IList<OptSelDto> GetDefaultOptSetOptSels(string path, bool includeLinks)
        {
            List<OptSelDto> osToReturn = new();

            // getting xml document
            if (!garbeRenXmlService.ValRootElem(path, "OptGroups"))
            {
                return osToReturn;
            }
            if (String.IsNullOrEmpty(path))
            {
                path = garberenXmlPath;
            }
            XDocument xdoc = garbeRenXmlService.GetXdoc(path);

            // getting all groups
            IOrderedEnumerable<XElement> groups = xdoc.Root.Element("OptGroups").Elements().OrderBy(xelem => (string)xelem.Attribute("Sort"));
            if (!groups.Any())
            {
                return osToReturn;
            }

            // add all groups and their sels to list as they appear in garberens.xml
            List<OptSelDto> osixs = new();
            foreach (XElement xg in groups)
            {
                // osog creation
                OptGroupDto og = new(
                    xg.Attribute("Sort")?.Value,
                    xg.Attribute("Name")?.Value,
                    xg.Attribute("Rule")?.Value,
                    bool.Parse(xg.Attribute("MultiSel")?.Value),
                    bool.Parse(xg.Attribute("RequireSel")?.Value)
                );

                XAttribute ogCodeAttr = xg.Attribute("Code");
                if (ogCodeAttr != null)
                {
                    og.Code = ogCodeAttr.Value;
                }

                // getting all default optsels from current optgroup
                foreach (XElement xelemSel in xg.Element("OptSels").Elements())
                {
                    XAttribute optSelIncludeAllOptSetsAttr = xelemSel.Attribute("IncludeAllOptSets");
                    // Selections without the attribute are left out, so only an explicit true
                    // counts. Both "true" and "True", as written by the add and edit paths,
                    // qualify.
                    if (optSelIncludeAllOptSetsAttr != null && optSelIncludeAllOptSetsAttr.Value.ToLower() == "true")
                    {
                        OptSelDto osix = new(
                            xelemSel.Attribute("Code")?.Value,
                            xelemSel.Attribute("Name")?.Value,
                            xelemSel.Attribute("Rule")?.Value,
                            xelemSel.Attribute("Abbr")?.Value,
                            bool.Parse(xelemSel.Attribute("IsDefault")?.Value),
                            og
                        );
                        if (optSelIncludeAllOptSetsAttr != null)
                        {
                            osix.IncludeAllOptSets = bool.Parse(optSelIncludeAllOptSetsAttr.Value);
                        }
                        XAttribute numberAttr = xelemSel.Attribute("Number");
                        if (numberAttr != null)
                        {
                            osix.Number = numberAttr.Value;
                        }
                        osixs.Add(osix);
                    }
                }
            }
            if (includeLinks)
            {
                // getting all linked files and adding list to given optsets
                IEnumerable<OptionLinkDto> ols = optionLinkDao.GetOptionLinks(path);
                foreach (OptionLinkDto ol in ols)
                {
                    // Each linked file is read with includeLinks false, one level deep, and every
                    // qualifying selection is appended, even when its code already appears.
                    foreach (OptSelDto osi in GetDefaultOptSetOptSels(ol.FilePath, false))
                    {
                        osixs.Add(osi);
                    }
                }
            }

            // sorting optsels into their optsets and return
            foreach (OptSelDto os in osixs.OrderBy(os => os.Code))
            {
                osToReturn.Add(os);
            }

            return osToReturn;
        }

        /// <summary>
        /// For each selection of the option set, finds the first group from the group DAO that has
        /// a non-empty Code, is not yet listed, and contains a selection with the same Code,
        /// compared with case. That group's Code is added as a new OptSelDto. For example, if
        /// selections A and B both belong to group G, A adds G; for B, G is already listed and
        /// skipped, so B adds another group containing B if one exists, or nothing.
        /// </summary>
        public IList<OptSelDto> GetExtraOptSels(OptSetDto ost)
        {
            List<OptSelDto> extraOptSels = new();
            IList<OptGroupDto> optGroups = optGroupDao.GetOptGroups();
            foreach (OptSelDto optSel in ost.OptSels)
            {
                string optSelCode = optSel.Code;
                bool optSelInOptGroupFound = false;
                foreach (OptGroupDto group in optGroups)
                {
                    // Once a group has been found for the current selection, the next pass of the
                    // inner loop stops, so each selection adds at most one entry.
                    if (optSelInOptGroupFound)
                    {
                        break;
                    }
                    if (String.IsNullOrEmpty(group.Code))
                    {
                        continue;
                    }
                    // Compares the group's Code with the codes of entries already added, which are
                    // group codes, so each group code appears at most once in the result.
                    if (extraOptSels.Any(x => x.Code == group.Code))
                    {
                        continue;
                    }
                    if (!group.OptSels.Any(x => x.Code == optSelCode))
                    {
                        continue;
                    }
                    extraOptSels.Add(new(group.Code));
                    optSelInOptGroupFound = true;
                }
            }
            return extraOptSels;
        }

        /// <summary>
        /// All four arguments are required, and a null one throws ArgumentNullException. An empty
        /// path is accepted here and is the value that path-based lookups fall back to.
        /// </summary>
        public OptSelDao(String garberensXmlPath, IOptionLinkDao optionLinkDao, IOptGroupDao optGroupDao, IGarbeRenXmlService garbeRenXmlService)
        {
            this.garberenXmlPath = garberensXmlPath ?? throw new ArgumentNullException("garberensXmlPath", "GarberensXmlPath cannot be null.");
            this.optionLinkDao = optionLinkDao ?? throw new ArgumentNullException("optionLinkDao", "OptionLinkDao cannot be null.");
            this.optGroupDao = optGroupDao ?? throw new ArgumentNullException("optGroupDao", "OptGroupDao cannot be null.");
            this.garbeRenXmlService = garbeRenXmlService ?? throw new ArgumentNullException("garbeRenXmlService", "GarbeRenXmlService cannot be null.");
        }
    }
}
