/*
 * Maps each Sheet element under LotSheets in the garberen XML file to a LotSheetDto and back.
 * GetLotSheets reads the file directly and tolerates a missing LotSheets element. SaveLotSheets
 * makes sure the file and element exist, clears the element and writes every sheet again, so each
 * save replaces the whole list.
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
    /// Reads and writes the sheet list kept under LotSheets in the garberen XML file.
    /// </summary>
    public class LotSheetDao : ILotSheetDao, IDataAccessObject
    {
        private readonly string garberenXmlPath;
        private readonly IGarbeRenXmlService garbeRenXmlService;

        public string getDatabaseIdentifier()
        {
            return garberenXmlPath;
        }

        public IList<LotSheetDto> GetLotSheets()
        {
            var result = new List<LotSheetDto>();

            XDocument xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);

            // The null-conditional leaves xfiles null when LotSheets is absent, which yields an
            // empty list. Sort is compared as text, so sheets with Sort 2 and 10 come back as 10,
            // then 2.
            var xfiles = xdoc.Root.Element("LotSheets")?.Elements().OrderBy(xelem => (string)xelem.Attribute("Sort"));

            if (xfiles != null)
            {
                foreach (var xfile in xfiles)
                {
                    // A missing Sort or FilePath attribute gives a null value rather than an
                    // error.
                    var file_tmp = new LotSheetDto()
                    {
                        Sort = (string)xfile.Attribute("Sort"),
                        FileModel = new FileModelDto()
                        {
                            FilePath = (string)xfile.Attribute("FilePath")
                        }
                    };

                    if (xfile.Attribute("Layout") != null) //Layout is optional to allow for backwards compatibility
                    {
                        file_tmp.Layout = (string)xfile.Attribute("Layout");
                    }

                    if (xfile.Attribute("Rule") != null) //Rule is optional to allow for backwards compatibility
                    {
                        file_tmp.Rule = (string)xfile.Attribute("Rule");
                    }

                    result.Add(file_tmp);
                }
            }

            return result;
        }

        public void SaveLotSheets(IList<LotSheetDto> lotSheets)
        {
            garbeRenXmlService.CreateNewFileIfDontExist(garberenXmlPath);
            if (!garbeRenXmlService.ValRootElem(garberenXmlPath, "LotSheets", true)) return;

            XDocument xdoc = garbeRenXmlService.GetXdoc(garberenXmlPath);
            XElement xroot = xdoc.Root.Element("LotSheets");
            xroot.RemoveAll();

            foreach (var lotsheet in lotSheets)
            {
                // The XAttribute constructor throws on a null value. A sheet with a null Sort,
                // Layout, FilePath or Rule, or a null FileModel, is therefore left out of the
                // saved list by the catch.
                try
                {
                    XElement xfile = new XElement("Sheet");
                    xfile.Add(new XAttribute("Sort", lotsheet.Sort));

                    // Layout and Rule are always written here, while GetLotSheets still accepts
                    // sheets that lack them.
                    xfile.Add(new XAttribute("Layout", lotsheet.Layout));

                    xfile.Add(new XAttribute("FilePath", lotsheet.FileModel.FilePath));

                    xfile.Add(new XAttribute("Rule", lotsheet.Rule));

                    xroot.Add(xfile);
                }
                catch (Exception) { }
            }

            garbeRenXmlService.SaveXdoc(xdoc, garberenXmlPath);
        }

        public LotSheetDao(string garberensXmlPath, IGarbeRenXmlService garbeRenXmlService)
        {
            this.garberenXmlPath = garberensXmlPath ?? throw new ArgumentNullException(nameof(garberensXmlPath), "GarberensXmlPath cannot be null.");
            this.garbeRenXmlService = garbeRenXmlService ?? throw new ArgumentNullException(nameof(garbeRenXmlService), "GarbeRenXmlService cannot be null.");
        }
    }
}
