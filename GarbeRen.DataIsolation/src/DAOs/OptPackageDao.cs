/*
 * Stores option packages as OptPackage elements nested under OptPackageGroup/OptPackages in an XML
 * file reached through an injected XML service, and reads them back as DTOs. Each public method
 * first checks the OptPackageGroups section with ValRootElem, loads an XDocument with GetXdoc,
 * queries or changes it with LINQ to XML, and writers then save it back with SaveXdoc. Edit,
 * delete and lookup by name match package names case-insensitively, while adding matches the group
 * name exactly. Option selections are stored as bare codes, and reading them back resolves each
 * code through the option selection accessor. Colors are written with Color.ToString and parsed
 * back with BrushConverter.
 */
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using System;
using System.Collections.Generic;
using System.Xml.Linq;
using System.Linq;
using System.Windows.Media;

namespace GarbeRen.DataIsolation.DAOs
{
    /// <summary>
    /// Database accessor for options
    /// </summary>
    public class OptPackageDao : IOptPackageDao, IDataAccessObject
    {
        // fields
        private readonly string garberenXmlPath;
        /// <summary>
        /// Used only when reading packages, to turn each stored OptSel code back into a full
        /// OptSelDto.
        /// </summary>
        private readonly IOptSelDao optSelDao;
        private readonly IGarbeRenXmlService garbeRenXmlService;

        /// <summary>
        /// Appends a new package under the group named by op.OptPackageGroup.Name. Returns false if
        /// the section check fails or no group has that name, and true after saving. Nothing here
        /// looks for an existing package with the same name, so a second one is appended beside it.
        /// </summary>
        public bool AddOptPackage(OptPackageDto op)
        {
            // The file is ensured before the section check, so a first add can run against a
            // missing file.
            this.garbeRenXmlService.CreateNewFileIfDontExist(this.garberenXmlPath);

            // Make sure optpackgroups section exists in garberens.xml
            if (!this.garbeRenXmlService.ValRootElem(this.garberenXmlPath, "OptPackageGroups", true))
            {
                return false;
            }

            // The group match below is exact and case-sensitive, unlike the lower-cased matches in
            // edit and delete. A group element without a Name attribute throws
            // NullReferenceException here.
            XDocument xdocGarberenXml = this.garbeRenXmlService.GetXdoc(this.garberenXmlPath);

            // See if op package group already exists
            List<XElement> optPackageGroupsXml = xdocGarberenXml.Root.Element("OptPackageGroups")
                .Elements()
                .Where(xe => xe.Attribute("Name").Value == op.OptPackageGroup.Name)
                .ToList();

            // Op package grp with given name doesn't exist
            if(optPackageGroupsXml.Count < 1)
            {
                // Returning here leaves the file untouched, because nothing has been saved yet.
                return false;
            }

            // Build XML for new op package
            XElement xnewOp = new XElement("OptPackage");
            xnewOp.Add(new XAttribute("Name", op.Name));
            // A new package always starts as non-default, whatever the DTO holds.
            xnewOp.Add(new XAttribute("IsDefault", false));

            if (op.Color != null)
            {
                SolidColorBrush b = op.Color.SolidColorBrush;
                // WPF formats a color as #AARRGGBB. For example, opaque red becomes "#FFFF0000",
                // which BrushConverter in the read methods turns back into a SolidColorBrush.
                string newColorStr = b.Color.ToString();
                xnewOp.Add(new XAttribute("Color", newColorStr));
            }
            else
            {
                // An empty Color attribute means no color. Readers check IsNullOrEmpty and then
                // leave Color unset. The attribute is still always written, because EditOptPackage
                // later sets its Value directly.
                xnewOp.Add(new XAttribute("Color", ""));
            }

            // Build XML for new opsel elements
            XElement xoptSels = new XElement("OptSels");
            foreach (OptSelDto os in op.OptSels)
            {
                // Only the code is stored. Name, rule and the other fields come from optSelDao
                // when the package is read back.
                xoptSels.Add(new XElement("OptSel", os.Code));
            }
            xnewOp.Add(xoptSels);

            // Add new op XML to xdoc
            optPackageGroupsXml[0].Element("OptPackages").Add(xnewOp);

            // Save xdoc
            this.garbeRenXmlService.SaveXdoc(xdocGarberenXml, this.garberenXmlPath);

            return true;
        }

        public string getDatabaseIdentifier()
        {
            return garberenXmlPath;
        }

        /// <summary>
        /// op identifies the stored package by name and holds its current group; top holds the new
        /// name, group, color and selections. Every package in any group whose name matches op.Name
        /// case-insensitively is rewritten.
        /// </summary>
        public bool EditOptPackage(OptPackageDto op, OptPackageDto top)
        {
            // Without the create flag, a missing section makes the method return false.
            if (!this.garbeRenXmlService.ValRootElem(this.garberenXmlPath, "OptPackageGroups"))
            {
                return false;
            }

            XDocument xdocGarberenXml = this.garbeRenXmlService.GetXdoc(this.garberenXmlPath);

            // Get optPackage element to edit
            List<XElement> optPackageXml = xdocGarberenXml.Root.Element("OptPackageGroups")
                .Elements("OptPackageGroup")
                .Elements("OptPackages")
                .Elements("OptPackage")
                .Where(xelem => xelem.Attribute("Name").Value.ToLower() == op.Name.ToLower()).ToList();

            // Change xml of each found package (should be one, but you never know)
            foreach (XElement xelem in optPackageXml)
            {
                // If op package group changed remove it from current group and put it in new group
                if (op.OptPackageGroup.Name.ToLower() != top.OptPackageGroup.Name.ToLower())
                {
                    // Remove op from current group
                    xelem.Remove();

                    // Get list of new opgrp to add to
                    List<XElement> optPackageGroupsXml = xdocGarberenXml.Root.Element("OptPackageGroups")
                        .Elements()
                        .Where(xe => xe.Attribute("Name").Value.ToLower() == top.OptPackageGroup.Name.ToLower())
                        .ToList();

                    // Op package grp with given name doesn't exist
                    if (optPackageGroupsXml.Count < 1)
                    {
                        // The earlier Remove only changed the in-memory document. Returning before
                        // SaveXdoc leaves the file exactly as it was.
                        return false;
                    }

                    // Add op to new grp's oplpks section
                    optPackageGroupsXml[0].Element("OptPackages").Add(xelem);
                }

                // Change xml for op name
                xelem.Attribute("Name").Value = top.Name;

                // Setting Attribute("Color").Value needs the attribute to exist. Packages written
                // by AddOptPackage always have one.
                if (top.Color != null)
                {
                    SolidColorBrush b = top.Color.SolidColorBrush;
                    string newColorStr = b.Color.ToString();
                    xelem.Attribute("Color").Value = newColorStr;
                }
                else
                {
                    xelem.Attribute("Color").Value = "";
                }

                // Delete all opsels from the op
                try
                {
                    // Every existing OptSels child is removed before one fresh OptSels is
                    // appended, so the package ends with exactly one.
                    xelem.Elements("OptSels").Remove();
                }
                catch(Exception) { }

                // Build XML for new opsel elements
                XElement xoptSels = new XElement("OptSels");
                foreach (OptSelDto os in top.OptSels)
                {
                    xoptSels.Add(new XElement("OptSel", os.Code));
                }

                xelem.Add(xoptSels);
            }

            // Save xdoc
            this.garbeRenXmlService.SaveXdoc(xdocGarberenXml, this.garberenXmlPath);

            // True is returned and the document is saved even when no package name matched.
            return true;
        }

        /// <summary>
        /// Deletes only the first package, in document order, whose name matches case-insensitively
        /// across all groups. Returns false if none matches.
        /// </summary>
        public bool DelOptPackage(OptPackageDto op)
        {
            if (!this.garbeRenXmlService.ValRootElem(this.garberenXmlPath, "OptPackageGroups"))
            {
                return false;
            }

            XDocument xdocGarberenXml = this.garbeRenXmlService.GetXdoc(this.garberenXmlPath);

            // Get optPackage element to delete
            List<XElement> optPackageXml = xdocGarberenXml.Root.Element("OptPackageGroups")
                .Elements("OptPackageGroup")
                .Elements("OptPackages")
                .Elements("OptPackage")
                .Where(xelem => xelem.Attribute("Name").Value.ToLower() == op.Name.ToLower()).ToList();

            // Op package with given name doesn't exist
            if (optPackageXml.Count < 1)
            {
                return false;
            }

            // Delete optPackage
            optPackageXml[0].Remove();

            // Save file
            this.garbeRenXmlService.SaveXdoc(xdocGarberenXml, this.garberenXmlPath);

            return true;
        }

        /// <summary>
        /// Returns null if the section check fails, and an empty list if no package holds the code.
        /// Each match comes back with its selections resolved and its group rebuilt.
        /// </summary>
        public IList<OptPackageDto> GetOptPackagesContaining(OptSelDto os)
        {
            List<OptPackageDto> opPackages = new List<OptPackageDto>();

            if (!this.garbeRenXmlService.ValRootElem(this.garberenXmlPath, "OptPackageGroups"))
            {
                return null;
            }

            XDocument xdocGarberen = this.garbeRenXmlService.GetXdoc(garberenXmlPath);

            IEnumerable<XElement> optPackagesXml = xdocGarberen.Root.Element("OptPackageGroups")
                .Elements("OptPackageGroup").Elements("OptPackages").Elements("OptPackage");

            foreach (XElement op in optPackagesXml)
            {
                // A package counts if any OptSel text equals os.Code exactly, case-sensitively. A
                // package without an OptSels child throws NullReferenceException.
                IEnumerable<XElement> optSels = op.Element("OptSels").Elements().Where(xopt => xopt.Value == os.Code);

                if (optSels.Any())
                {
                    // Build optpackage item
                    OptPackageDto currOp = new OptPackageDto();
                    currOp.Name = op.Attribute("Name").Value;

                    if (!String.IsNullOrEmpty(op.Attribute("Color")?.Value))
                    {
                        SolidColorBrush scb = new BrushConverter().ConvertFrom(op.Attribute("Color")?.Value) as SolidColorBrush;
                        SolidColorBrushModelDto scbmdto = new SolidColorBrushModelDto();
                        scbmdto.SolidColorBrush = scb;
                        currOp.Color = scbmdto;
                    }

                    currOp.OptSels = new System.Collections.ObjectModel.ObservableCollection<OptSelDto>();
                    foreach (XElement xelem in op.Element("OptSels").Elements())
                    {
                        // A DTO built from the bare code is the lookup key. Codes that the
                        // accessor cannot resolve return null and are skipped.
                        OptSelDto newOpSel = this.optSelDao.GetOptSel(this.garberenXmlPath, new OptSelDto(xelem.Value));
                        if (newOpSel != null)
                        {
                            currOp.OptSels.Add(newOpSel);
                        }
                    }

                    // Build optpackagegroup item
                    XElement xelemOpPackGrp = op.Parent.Parent;
                    // The group is the package element's grandparent, because the package sits
                    // inside OptPackages inside OptPackageGroup.
                    OptPackageGroupDto opgrp = new OptPackageGroupDto();
                    opgrp.Sort = xelemOpPackGrp.Attribute("Sort")?.Value;
                    opgrp.Name = xelemOpPackGrp.Attribute("Name")?.Value;
                    // Boolean.Parse throws if the attribute is missing or is anything other than
                    // true/false in any letter case, so MultiSel and RequireSel are required on
                    // groups.
                    opgrp.MultiSel = Boolean.Parse(xelemOpPackGrp.Attribute("MultiSel")?.Value);
                    opgrp.RequireSel = Boolean.Parse(xelemOpPackGrp.Attribute("RequireSel")?.Value);

                    if (!String.IsNullOrEmpty(xelemOpPackGrp.Attribute("Color")?.Value))
                    {
                        SolidColorBrush scb = new BrushConverter().ConvertFrom(xelemOpPackGrp.Attribute("Color")?.Value) as SolidColorBrush;
                        SolidColorBrushModelDto scbmdto = new SolidColorBrushModelDto();
                        scbmdto.SolidColorBrush = scb;
                        opgrp.Color = scbmdto;
                    }

                    currOp.OptPackageGroup = opgrp;

                    // Add item
                    opPackages.Add(currOp);
                }
            }

            return opPackages;
        }

        /// <summary>
        /// Returns the first package, in document order, whose name matches opTmp.Name
        /// case-insensitively, or null. Unlike GetOptPackagesContaining, it loads no selections and
        /// passes the color as the raw attribute string.
        /// </summary>
        public OptPackageDto GetOptPackageByName(OptPackageDto opTmp)
        {
            if (!this.garbeRenXmlService.ValRootElem(this.garberenXmlPath, "OptPackageGroups"))
            {
                return null;
            }

            XDocument xdocGarberen = this.garbeRenXmlService.GetXdoc(garberenXmlPath);

            IEnumerable<XElement> optPackageGroupsXml = xdocGarberen.Root.Element("OptPackageGroups").Elements("OptPackageGroup");

            if(optPackageGroupsXml.Any())
            {
                foreach (XElement opgxelem in optPackageGroupsXml)
                {
                    IEnumerable<XElement> optPackage = opgxelem.Element("OptPackages").Elements();

                    foreach(XElement opxelem in optPackage)
                    {
                        if (opxelem.Attribute("Name").Value.ToLower() == opTmp.Name.ToLower())
                        {
                            // build op package group
                            OptPackageGroupDto opg = new OptPackageGroupDto();
                            // The group DTO is built only when a package matches, from the group
                            // element currently being iterated.
                            opg.Sort = opgxelem.Attribute("Sort")?.Value;
                            opg.Name = opgxelem.Attribute("Name")?.Value;
                            opg.MultiSel = Boolean.Parse(opgxelem.Attribute("MultiSel")?.Value);
                            opg.RequireSel = Boolean.Parse(opgxelem.Attribute("RequireSel")?.Value);
                            if (!String.IsNullOrEmpty(opgxelem.Attribute("Color")?.Value))
                            {
                                SolidColorBrush scb = new BrushConverter().ConvertFrom(opgxelem.Attribute("Color")?.Value) as SolidColorBrush;
                                SolidColorBrushModelDto scbmdto = new SolidColorBrushModelDto();
                                scbmdto.SolidColorBrush = scb;
                                opg.Color = scbmdto;
                            }

                            // build op package
                            return new OptPackageDto(
                                opxelem.Attribute("Name")?.Value,
                                opxelem.Attribute("Color")?.Value,
                                Boolean.Parse(opxelem.Attribute("IsDefault")?.Value),
                                opg);
                        }
                    }
                }
            }

            return null;
        }

        // ctors
        public OptPackageDao(string garberensXmlPath, IOptSelDao optSelDao, IGarbeRenXmlService garbeRenXmlService)
        {
            // All three dependencies are required, and a null throws at construction rather than
            // later.
            this.garberenXmlPath = garberensXmlPath ?? throw new ArgumentNullException("garberensXmlPath", "GarberensXmlPath cannot be null.");
            this.optSelDao = optSelDao ?? throw new ArgumentNullException("optSelDao", "OptSelDao cannot be null.");
            this.garbeRenXmlService = garbeRenXmlService ?? throw new ArgumentNullException("garbeRenXmlService", "GarbeRenXmlService cannot be null.");
        }
    }
}
