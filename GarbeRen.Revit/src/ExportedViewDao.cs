/*
 * Turns a Revit view's data and parameters into an XML document with one ExportedView root holding
 * Parameter children, saves it to disk, and reads such an element back into an ExportedViewDto.
 * BuildExportedViewXDocument and GetExportedView share the attribute names, so renaming one side
 * means renaming the other. SaveAndCleanExportedViewXml writes the document and then deletes
 * matching files beside it.
 */
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.IO;
using System.Xml.Linq;

namespace GarbeRen.Revit
{
    public class ExportedViewDao : IExportedViewDao
    {

        public void SaveExportedViewXml(XDocument xdoc, string filePath)
        {
           Logger.LogDebug($"{nameof(ExportedViewDao)}.{nameof(SaveExportedViewXml)}");
            xdoc.Save(filePath);
        }

        public void SaveAndCleanExportedViewXml(XDocument xdoc, string filePath, string searchPattern)
        {
            Logger.LogDebug($"{nameof(ExportedViewDao)}.{nameof(SaveAndCleanExportedViewXml)}");
            // Deletion runs after the save, so searchPattern must not match the new file's name or
            // the file just written is removed too.
            xdoc.Save(filePath);

            var xmlDirectoryPath = System.IO.Path.GetDirectoryName(filePath);
            // Every file matching searchPattern in the saved file's directory is deleted, not only
            // older exports.
            foreach (var item in new DirectoryInfo(xmlDirectoryPath).GetFiles(searchPattern))
            {
                item.Delete();
            }
        }



        public XDocument BuildExportedViewXDocument(ViewDto v, Common.Models.RevitProjectFile rpf,  string ExportFileName)
        {

            Logger.LogDebug($"{nameof(ExportedViewDao)}.{nameof(BuildExportedViewXDocument)}");
            XDocument xdoc = new XDocument(
                    new XDeclaration("1.0", null, null));

            var xpview = new XElement("ExportedView");
            xpview.Add(new XAttribute("ProjectFileName", rpf.FileName));
            xpview.Add(new XAttribute("DrawingFileName", ExportFileName));
            xpview.Add(new XAttribute("ViewId", v.ViewId));
            xpview.Add(new XAttribute("ViewName", v.ViewName));
            // The enum is written by its name, for example "FloorPlan", which Enum.Parse in
            // GetExportedView turns back into the value.
            xpview.Add(new XAttribute("ViewType", v.ViewType));
            xpview.Add(new XAttribute("ViewScale", v.ViewScale));


            foreach (var p in v.Parameters)
            {
                // Parameters with no stored value are left out, so a read-back view has none with
                // StorageType None from this writer.
                if (p.StorageType == StorageType.None)
                    continue;

                var xp = new XElement("Parameter");
                xp.Add(new XAttribute("Id", p.IdValue));
                xp.Add(new XAttribute("Name", p.DefinitionName));
                xp.Add(new XAttribute("StorageType", p.StorageType));
                xp.Add(new XAttribute("AsDouble", p.AsDouble));
                xp.Add(new XAttribute("AsInteger", p.AsInteger));
                string strAsString = p.AsString;
                // XAttribute throws on a null value, so a missing string is stored as an empty
                // one.
                if (string.IsNullOrEmpty(strAsString))
                    strAsString = "";
                xp.Add(new XAttribute("AsString", strAsString));
                xpview.Add(xp);
            }

            xdoc.Add(xpview);
            return xdoc;
        }


       
        public ExportedViewDto GetExportedView(XElement xelem)
        {

            Logger.LogDebug($"{nameof(ExportedViewDao)}.{nameof(GetExportedView)}");
            var item = new ExportedViewDto();
            // A missing attribute makes Attribute return null and throws here rather than giving a
            // default.
            item.ViewId = Conversions.ToInteger(xelem.Attribute("ViewId").Value);
            item.ViewName = xelem.Attribute("ViewName").Value;
            // Enum.Parse accepts the written name or a number; the boxed result goes through int
            // back to ViewType.
            item.ViewType = (ViewType)Conversions.ToInteger(Enum.Parse(typeof(ViewType), xelem.Attribute("ViewType").Value));
            item.ViewScale = xelem.Attribute("ViewScale").Value;
            foreach (var p in xelem.Elements("Parameter"))
                item.Parameters.Add(new Models.ExportedViewParameter()
                {
                    Id = Conversions.ToInteger(p.Attribute("Id").Value),
                    Name = p.Attribute("Name").Value,
                    StorageType = (StorageType)Conversions.ToInteger(Enum.Parse(typeof(StorageType), p.Attribute("StorageType").Value)),
                    AsDouble = (double)p.Attribute("AsDouble"),
                    AsInteger = Conversions.ToInteger(p.Attribute("AsInteger").Value),
                    AsString = p.Attribute("AsString").Value,
                });

            return item;
        }


    }
}
