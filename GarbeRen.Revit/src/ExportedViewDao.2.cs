/*
 * Records a Revit view's export as a small XML document and reads it back.
 * BuildExportedViewXDocument writes the view's attributes and one Parameter child per stored
 * parameter; the Save methods write that document to disk; GetExportedView turns an ExportedView
 * element back into an ExportedViewDto, reading the same attribute names the builder wrote.
 */
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using System;
using System.IO;
using System.Xml.Linq;

namespace GarbeRen.Revit;

public class ExportedViewDao : IExportedViewDao {

    public ExportedViewDao() {

    }
    public void SaveExportedViewXml(XDocument xdoc, string filePath) {
        Logger.LogDebug($"{nameof(ExportedViewDao)}.{nameof(SaveExportedViewXml)}");
        xdoc.Save(filePath);
    }

    /// <summary>
    /// The file is saved before the cleanup, and then files in its directory (not subdirectories)
    /// whose names match searchPattern are deleted.
    /// </summary>
    public void SaveAndCleanExportedViewXml(XDocument xdoc, string filePath, string searchPattern) {
        Logger.LogDebug($"{nameof(ExportedViewDao)}.{nameof(SaveAndCleanExportedViewXml)}");
        xdoc.Save(filePath);

        var dirName = Path.GetDirectoryName(filePath);
        var LS = new DirectoryInfo(dirName);
        var exportedFiles = LS.GetFiles(searchPattern);
        
        foreach (var file in exportedFiles) {
            file.Delete();
        }
    }


    public XDocument BuildExportedViewXDocument(ViewDto v, RevitProjectFile rpf, string ExportFileName) {
        Logger.LogDebug($"{nameof(ExportedViewDao)}.{nameof(BuildExportedViewXDocument)}");

        XDocument xdoc = new XDocument(new XDeclaration("1.0", null, null));
        XElement xeView = new XElement("ExportedView");

        //need to have this match drawing file name so we can mark the view as exported
        xeView.Add(new XAttribute("ProjectFileName", rpf.FileName));
        xeView.Add(new XAttribute("DrawingFileName", ExportFileName));
        xeView.Add(new XAttribute("ViewId", v.ViewId));
        xeView.Add(new XAttribute("ViewName", v.ViewName));
        xeView.Add(new XAttribute("ViewType", v.ViewType));
        xeView.Add(new XAttribute("ViewScale", v.ViewScale));

        //Save stuff for later comparing drawings file to project file
        foreach (var parm in v.Parameters) {
            // ElementId parameters are never written, so GetExportedView never sees them.
            if (parm.StorageType == (int)Autodesk.Revit.DB.StorageType.ElementId) {
                continue;
            }

            var xeParm = new XElement("Parameter");
            xeParm.Add(new XAttribute("Id", parm.IdValue));
            xeParm.Add(new XAttribute("Name", parm.DefinitionName));
            xeParm.Add(new XAttribute("StorageType", parm.StorageType));
            xeParm.Add(new XAttribute("AsDouble", parm.AsDouble));
            xeParm.Add(new XAttribute("AsInteger", parm.AsInteger));
            var strValue = parm.AsString;
            // XAttribute throws on a null value, so null becomes "" and reads back as "", not
            // null.
            if (string.IsNullOrEmpty(strValue)) strValue = "";
            xeParm.Add(new XAttribute("AsString", strValue));

            xeView.Add(xeParm);
        }

        xdoc.Add(xeView);
        return xdoc;
    }

    public ExportedViewDto GetExportedView(XElement xelem) {
        Logger.LogDebug($"{nameof(ExportedViewDao)}.{nameof(GetExportedView)}");
        var ev = new ExportedViewDto();
        ev.ViewId = (int)xelem.Attribute("ViewId");
        ev.ViewName = (string)xelem.Attribute("ViewName");
        // Enum.Parse takes either the member name or its number, so the ViewType text round-trips
        // whether the builder wrote a name or a number.
        ev.ViewType = (Autodesk.Revit.DB.ViewType)(int)Enum.Parse(typeof(Autodesk.Revit.DB.ViewType), (string)xelem.Attribute("ViewType"));
        ev.ViewScale = (string)xelem.Attribute("ViewScale");

        //Load stuff for later comparing drawings file to project file
        foreach (var xeParm in xelem.Elements("Parameter")) {
            var p = new GarbeRen.Revit.Models.ExportedViewParameter();
            // The explicit int and double casts throw if the attribute is missing, while the
            // string casts return null instead.
            p.Id = (int)xeParm.Attribute("Id");
            p.Name = (string)xeParm.Attribute("Name");
            p.StorageType = (Autodesk.Revit.DB.StorageType)(int)Enum.Parse(typeof(Autodesk.Revit.DB.StorageType), (string)xeParm.Attribute("StorageType"));
            p.AsDouble = (double)xeParm.Attribute("AsDouble");
            p.AsInteger = (int)xeParm.Attribute("AsInteger");
            p.AsString = (string)xeParm.Attribute("AsString");

            ev.Parameters.Add(p);
        }

        return ev;
    }
}
