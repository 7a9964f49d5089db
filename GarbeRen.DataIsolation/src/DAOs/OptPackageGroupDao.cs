/*
 * Reads and writes option package groups as OptPackageGroup elements in a garberen XML file. Each
 * group carries Sort, Name, MultiSel, RequireSel and Color attributes and a nested OptPackages
 * list. Every public method uses the injected XML service in the same order: validate the root
 * element, load an XDocument, then query or change it, saving the whole document after a change.
 * Groups are found by name with case ignored. The read methods rebuild DTOs from the attributes,
 * turn color text back into brushes with WPF's BrushConverter, and resolve each package's OptSel
 * codes through the injected OptSel DAO against the document already loaded.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows.Media;
using System.Xml.Linq;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;

namespace GarbeRen.DataIsolation.DAOs
{
    /// <summary>
    /// Stores option package groups under the OptPackageGroups element of the garberen XML file;
    /// each call reads the file fresh and saves the whole document back.
    /// </summary>
    public class OptPackageGroupDao : IDataAccessObject, IOptPackageGroupDao
    {

        /// <summary>
        /// File path that every call loads and saves; getDatabaseIdentifier also returns it as the
        /// identifier.
        /// </summary>
        private readonly string garberenXmlPath;
        readonly IGarbeRenXmlService garbeRenXmlService;
        readonly IOptSelDao optSelDao;

        /// <summary>
        /// Constructor requires a non-null garberensXmlPath, optSelDao and garbeRenXmlService
        /// </summary>
        /// <param name="garberensXmlPath"></param>
        public OptPackageGroupDao(string garberensXmlPath, IOptSelDao optSelDao, IGarbeRenXmlService garbeRenXmlService)
        {
            // A null dependency fails here at construction, so the methods below never check these
            // fields for null.
            garberenXmlPath = garberensXmlPath ?? throw new ArgumentNullException("garberensXmlPath", "GarberensXmlPath cannot be null.");
            this.optSelDao = optSelDao ?? throw new ArgumentNullException("optSelDao", "OptSelDao cannot be null.");
            this.garbeRenXmlService = garbeRenXmlService ?? throw new ArgumentNullException("garbeRenXmlService", "GarbeRenXmlService cannot be null.");
        }

        /// <summary>
        /// Adds an Opt Package Group to the garberen xml file.
        /// </summary>
        /// <param name="opg"></param>
        /// <returns>False if a parameter is null or the root element is not valid</returns>
        public bool AddOptPackageGroup(OptPackageGroupDto opg)
        {
            // A null group is rejected before the file is created or touched.
            if (opg == null) return false;
            // The file is created first so that a group can be added when no garberen file exists
            // yet; the root check passes true here, unlike the other methods, which pass false.
            garbeRenXmlService.CreateNewFileIfDontExist(garberenXmlPath);
            bool valRootElemExists = garbeRenXmlService.ValRootElem(garberenXmlPath, "OptPackageGroups", true);
            if (!valRootElemExists) return false;

            // Read xml
            XDocument xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);

            // RequireSel is always written as false here whatever opg.RequireSel holds; only
            // EditOptPackageGroup can set it to true and pick a default package.
            XElement opgXelem = new("OptPackageGroup");
            // Sort is stored as text, and GetOptPackageGroups orders by it as a string, so "10"
            // sorts before "9".
            opgXelem.Add(new XAttribute("Sort", opg.Sort));
            opgXelem.Add(new XAttribute("Name", opg.Name));
            opgXelem.Add(new XAttribute("MultiSel", opg.MultiSel));
            opgXelem.Add(new XAttribute("RequireSel", false));

            // An empty Color attribute means no color; the read methods skip brush conversion when
            // they see an empty string.
            if (opg.Color == null)
                opgXelem.Add(new XAttribute("Color", ""));
            else
            {
                SolidColorBrush brush = opg.Color.SolidColorBrush;
                // The brush's Color is stored as hex text, which BrushConverter in the read
                // methods parses back into a SolidColorBrush.
                string colorStr = brush.Color.ToString();
                opgXelem.Add(new XAttribute("Color", colorStr));
            }

            // An empty OptPackages child is always written, because GetOptPackageGroup reads
            // Element("OptPackages") without a null check.
            opgXelem.Add(new XElement("OptPackages"));

            // No check is made for an existing group with the same name. A duplicate is appended,
            // after which Get returns the first match and Del and Edit act on every match.
            xdoc.Root.Element("OptPackageGroups").Add(opgXelem);
            garbeRenXmlService.SaveXdoc(xdoc, garberenXmlPath);
            return true;
        }

        /// <summary>
        /// DelOptPackageGroup removes the OptPackageGroup given from the Xdocument object and then 
        /// writes the xml to the garberenXmlPath
        /// </summary>
        /// <param name="opg"></param>
        /// <returns>bool true if the xml was valid and saved</returns>
        public bool DelOptPackageGroup(OptPackageGroupDto opg)
        {
            // Unlike AddOptPackageGroup, this passes false to the root check, so a missing file is
            // not created. A null opg is not checked and would fail at opg.Name.
            if (!garbeRenXmlService.ValRootElem(garberenXmlPath, "OptPackageGroups", false)) return false;
            // Read xml
            XDocument xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);

            // Get elem and remove
            List<XElement> opgs = (from xelem in xdoc.Root.Element("OptPackageGroups").Elements("OptPackageGroup")
                                   where string.Equals(xelem.Attribute("Name")?.Value, opg.Name, StringComparison.OrdinalIgnoreCase)
                                   select xelem).ToList<XElement>();
            // The matches are copied into a list first, so removing elements does not disturb the
            // query that found them.
            foreach (XElement item in opgs)
            {
                item.Remove();
            }

            // Save xml
            garbeRenXmlService.SaveXdoc(xdoc, garberenXmlPath);
            // Returns true even when no group matched the name; the unchanged document is still
            // saved.
            return true;
        }

        /// <summary>
        /// Finds groups whose name matches opg and overwrites their attributes with topg's values;
        /// renaming a group means opg carries the current name and topg the new one.
        /// </summary>
        public bool EditOptPackageGroup(OptPackageGroupDto opg, OptPackageGroupDto topg)
        {
            if (opg == null || topg == null) return false;
            if (!garbeRenXmlService.ValRootElem(garberenXmlPath, "OptPackageGroups", false)) return false;
            XDocument xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);
            // Both names are lowercased for the comparison. Every OptPackageGroup element must
            // have a Name attribute here, or reading Value throws.
            List<XElement> opgs = (from xelem in xdoc.Root.Element("OptPackageGroups").Elements("OptPackageGroup")
                                   where (xelem.Attribute("Name").Value.ToLower() == opg.Name.ToLower()) //opg.Name = 사용자가 정의한 이름으로 탐색
                                   select xelem).ToList<XElement>();

            foreach (XElement item in opgs)
            {
                item.Attribute("Sort").Value = topg.Sort;
                item.Attribute("Name").Value = topg.Name;
                // bool.ToString writes "True" or "False", the forms that bool.Parse in the read
                // methods accepts.
                item.Attribute("MultiSel").Value = topg.MultiSel.ToString();
                item.Attribute("RequireSel").Value = topg.RequireSel.ToString();
                if (topg.Color == null) //색상 결정되지않은 경우 ""
                {
                    item.Attribute("Color").Value = "";
                }
                else //색상 결정된경우
                {

                    SolidColorBrush brush = topg.Color.SolidColorBrush;
                    string colorStr = brush.Color.ToString();
                    item.Attribute("Color").Value = colorStr;
                }
                // Every package's IsDefault is rewritten. With RequireSel false, all become
                // "False". With RequireSel true and DefaultPackage B, packages A and B become
                // "False" and "True".
                foreach (XElement itemXOptPack in item.Element("OptPackages").Elements())
                {
                    if (topg.RequireSel == false)
                    {
                        itemXOptPack.Attribute("IsDefault").Value = "False";
                    }
                    else //XML XOptPackageGroup에 IsDefault Setting
                    {
                        // When RequireSel is true, topg.DefaultPackage must be set or nothing is saved;
                        // the name match here is case-sensitive, unlike the group lookup.
                        if (topg.DefaultPackage == null) return false;
                        // An early return above happens before SaveXdoc, so attribute changes
                        // already made in memory to this or earlier groups are discarded.
                        if (itemXOptPack.Attribute("Name").Value == topg.DefaultPackage.Name)
                        {
                            itemXOptPack.Attribute("IsDefault").Value = "True";
                        }
                        else
                        {
                            itemXOptPack.Attribute("IsDefault").Value = "False";
                        }
                    }
                }
            }
            // Save xml
            garbeRenXmlService.SaveXdoc(xdoc, garberenXmlPath);
            return true;
        }

        public string getDatabaseIdentifier()
        {
            return garberenXmlPath;
        }


        /// <summary>
        /// Only opg.Name is used as the key. The result is a new DTO built from the file, or null
        /// when the input is null, the root is invalid or no name matches.
        /// </summary>
        public OptPackageGroupDto GetOptPackageGroup(OptPackageGroupDto opg)
        {
            if (opg == null) return null;
            if (!garbeRenXmlService.ValRootElem(garberenXmlPath, "OptPackageGroups", false)) return null;

            XDocument xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);
            var opgsXml = from xelem in xdoc.Root.Element("OptPackageGroups").Elements("OptPackageGroup")
                          where string.Equals(xelem.Attribute("Name")?.Value, opg.Name, StringComparison.OrdinalIgnoreCase)
                          select xelem;

            // With duplicate names, the first matching element in document order is used.
            if (opgsXml.Any())
            {
                XElement opgXml = opgsXml.First();
                OptPackageGroupDto opgDto = new OptPackageGroupDto();

                opgDto.Sort = opgXml.Attribute("Sort")?.Value;
                opgDto.Name = opgXml.Attribute("Name")?.Value;
                // bool.Parse throws if the attribute is missing or holds anything other than a
                // true/false word.
                opgDto.MultiSel = bool.Parse(opgXml.Attribute("MultiSel")?.Value);
                opgDto.RequireSel = bool.Parse(opgXml.Attribute("RequireSel")?.Value);
                if (!string.IsNullOrEmpty(opgXml.Attribute("Color")?.Value))
                {
                    // The "as" cast gives a null brush if the converter yields a brush that is not
                    // a SolidColorBrush.
                    SolidColorBrush brush = new BrushConverter().ConvertFrom(opgXml.Attribute("Color")?.Value) as SolidColorBrush;
                    SolidColorBrushModelDto colorModel = new SolidColorBrushModelDto();
                    colorModel.SolidColorBrush = brush;
                    opgDto.Color = colorModel;
                }

                ObservableCollection<OptPackageDto> optPacks = new ObservableCollection<OptPackageDto>();
                // Packages are ordered by Name as strings, so the DTO order can differ from the
                // order in the file.
                var xopts = from xOptPack in opgXml.Element("OptPackages").Elements()
                            orderby xOptPack.Attribute("Name")?.Value
                            select xOptPack;
                foreach (XElement xopt in xopts)
                {
                    OptPackageDto optpackDto = new OptPackageDto();
                    optpackDto.Name = xopt.Attribute("Name")?.Value;
                    optpackDto.IsDefault = bool.Parse(xopt.Attribute("IsDefault")?.Value);
                    // Each package keeps a reference back to its parent group DTO.
                    optpackDto.OptPackageGroup = opgDto;
                    if (!string.IsNullOrEmpty(xopt.Attribute("Color")?.Value))
                    {
                        SolidColorBrush brush = new BrushConverter().ConvertFrom(xopt.Attribute("Color")?.Value) as SolidColorBrush;
                        SolidColorBrushModelDto colorModel = new SolidColorBrushModelDto();
                        colorModel.SolidColorBrush = brush;
                        optpackDto.Color = colorModel;
                    }
                    // set default pack if Require Sel is true and is default package
                    if (opgDto.RequireSel && optpackDto.IsDefault)
                    {
                        // If several packages are marked IsDefault, the one last in name order
                        // wins.
                        opgDto.DefaultPackage = optpackDto;
                    }

                    ObservableCollection<OptSelDto> optSelsOc = new ObservableCollection<OptSelDto>();
                    // Each package must have an OptSels element; its children's text values are
                    // OptSel codes, taken in alphabetical order.
                    var xoptsels = from xOptSel in xopt.Element("OptSels").Elements()
                                   orderby xOptSel.Value
                                   select xOptSel;
                    foreach (XElement xoptsel in xoptsels)
                    {
                        // The lookup runs against the already loaded xdoc, and codes the OptSel
                        // DAO cannot find are left out of the collection.
                        OptSelDto optsel = optSelDao.GetOptSel(xdoc, new OptSelDto(xoptsel.Value));
                        if (optsel != null)
                        {
                            optSelsOc.Add(optsel);
                        }
                    }
                    optpackDto.OptSels = optSelsOc;
                    optPacks.Add(optpackDto);
                }
                opgDto.OptPackages = optPacks;
                return opgDto;
            }
            else return null;

        }

        /// <summary>
        /// InheritColorFromGroup: 패키지의 색을 그룹에서 상속 받을지 여부를 결정, 
        ///						   true일 시 그룹 색상 상속, 
        ///						   false일 시 그룹 색상 무시
        /// </summary>
        /// <param name="InheritColorFromGroup"></param>
        public IList<OptPackageGroupDto> GetOptPackageGroups(bool InheritColorFromGroup)
        {
            // An empty list, never null, is returned when the root check fails.
            List<OptPackageGroupDto> pkg = new();
            XDocument xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);
            // Validation here uses the overload that takes the loaded document, so the file is
            // read before the check rather than after it.
            if (!garbeRenXmlService.ValRootElem(xdoc, "OptPackageGroups")) return pkg;
            var xelems = from xelem in xdoc.Root.Element("OptPackageGroups").Elements()
                         orderby (string)xelem.Attribute("Sort")
                         select xelem;
            foreach (XElement xelem in xelems)
            {
                OptPackageGroupDto opg = new OptPackageGroupDto();
                opg.Sort = xelem.Attribute("Sort")?.Value;
                opg.Name = xelem.Attribute("Name")?.Value;
                opg.MultiSel = bool.Parse(xelem.Attribute("MultiSel")?.Value);
                opg.RequireSel = bool.Parse(xelem.Attribute("RequireSel")?.Value);
                if (!string.IsNullOrEmpty(xelem.Attribute("Color")?.Value))
                {
                    SolidColorBrush brush = new BrushConverter().ConvertFrom(xelem.Attribute("Color")?.Value) as SolidColorBrush;
                    SolidColorBrushModelDto colorModel = new SolidColorBrushModelDto();
                    colorModel.SolidColorBrush = brush;
                    opg.Color = colorModel;
                }

                ObservableCollection<OptPackageDto> optPacks = new ObservableCollection<OptPackageDto>();
                // A group without an OptPackages element still gets an empty collection instead of
                // failing.
                if (xelem.Element("OptPackages") != null)
                {
                    var xopts = from xOptPack in xelem.Element("OptPackages").Elements()
                                orderby xOptPack.Attribute("Name")?.Value
                                select xOptPack;
                    foreach (XElement xopt in xopts)
                    {
                        OptPackageDto optpackDto = new OptPackageDto();
                        optpackDto.Name = xopt.Attribute("Name")?.Value;
                        optpackDto.IsDefault = bool.Parse(xopt.Attribute("IsDefault")?.Value);
                        optpackDto.OptPackageGroup = opg;
                        if (!string.IsNullOrEmpty(xopt.Attribute("Color")?.Value))
                        {
                            SolidColorBrush brush = new BrushConverter().ConvertFrom(xopt.Attribute("Color")?.Value) as SolidColorBrush;
                            SolidColorBrushModelDto colorModel = new SolidColorBrushModelDto();
                            colorModel.SolidColorBrush = brush;
                            optpackDto.Color = colorModel;
                        }
                        // option package class의 color가 empty일 시
                        // 그룹의 색상을 pacakge의 색상으로 덮어씀
                        if (optpackDto.Color == null & InheritColorFromGroup == true)
                        {
                            // The package and the group then share the same
                            // SolidColorBrushModelDto instance, so changing one brush changes
                            // both.
                            optpackDto.Color = opg.Color;
                        }
                        // set default pack if Require Sel is true and is default package
                        if (opg.RequireSel && optpackDto.IsDefault)
                        {
                            opg.DefaultPackage = optpackDto;
                        }
                        ObservableCollection<OptSelDto> optSelsOc = new ObservableCollection<OptSelDto>();
                        var xoptsels = from xOptSel in xopt.Element("OptSels").Elements()
                                       orderby xOptSel.Value
                                       select xOptSel;
                        foreach (XElement xoptsel in xoptsels)
                        {
                            // Codes that do not resolve to an OptSel are dropped, so OptSels can
                            // hold fewer entries than the XML lists.
                            OptSelDto optsel = optSelDao.GetOptSel(xdoc, new OptSelDto(xoptsel.Value));
                            if (optsel != null)
                            {
                                optSelsOc.Add(optsel);
                            }
                        }
                        optpackDto.OptSels = optSelsOc;
                        optPacks.Add(optpackDto);
                    }
                }
                opg.OptPackages = optPacks;
                // Groups are added in the Sort order computed above, each with its packages
                // already sorted by name.
                pkg.Add(opg);
            }
            return pkg;
        }

    }
}
