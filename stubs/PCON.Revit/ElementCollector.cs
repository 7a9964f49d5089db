// Stand-in for PCON.Revit.API.ScanningEngine.ElementCollector of the Pipeline Connect add-in. The add-in's
// quantity scanning engine is not rebuilt: a collect writes the house, the configuration and the model's
// elements (id, category, name) as plain XML. House options are read from Pipeline through 018.
using System;
using System.Collections.ObjectModel;
using ConfigurationManager = System.Configuration.ConfigurationManager;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Autodesk.Revit.DB;
using PCON.Revit.API.Models;
using PipelineIntegrator;
using ZENRERO.Pipeline.SharedLib;

namespace PCON.Revit.API.ScanningEngine
{
    public class ElementCollector
    {
        public void Collect_AsBIMPipelineXML(Document doc, Stream stream) => Write(doc, stream, "BIMPipeline", null);

        public void Collect_AsBuilt_AsXML(Document doc, Stream stream, Configuration options = null) => Write(doc, stream, "AsBuilt", options);

        /// <summary>
        /// The structural options offered on the Pipeline house with the given id, read with the
        /// add-in's Pipeline sign-in (PipelineSitePath, PipelineUser, PipelinePassword in PCON.Revit.dll.config).
        /// </summary>
        public ObservableCollection<SharedStructuralHouseOption> GetPipelineHouseOptions(string houseId)
        {
            var settings = ConfigurationManager.OpenExeConfiguration(typeof(ElementCollector).Assembly.Location).AppSettings.Settings;
            string site = settings["PipelineSitePath"]?.Value;
            if (string.IsNullOrEmpty(site)) throw new InvalidOperationException("Pipeline Connect is not signed in to a Pipeline site.");
            var pipeline = new PipelineService();
            string signature = pipeline.GetResourceClientManagerSignature(site, settings["PipelineUser"]?.Value, settings["PipelinePassword"]?.Value);
            return pipeline.GetStructuralHouseOptions(site, signature, houseId);
        }

        /// <summary>
        /// Writes the XML and closes the stream (the callers hand it over without closing it).
        /// </summary>
        private static void Write(Document doc, Stream stream, string kind, Configuration cfg)
        {
            var root = new XElement(kind,
                new XAttribute("HouseCode", Utils.getHouseCodeFromProject(doc)),
                new XAttribute("HouseName", Utils.getHouseNameFromProject(doc)),
                new XAttribute("Database", Utils.getDatabasePath()));
            if (cfg != null)
                root.Add(new XElement("Configuration",
                    new XAttribute("name", cfg.name ?? ""), new XAttribute("code", cfg.code ?? ""), new XAttribute("description", cfg.description ?? ""),
                    cfg.options.Select(o => new XElement("Option", new XAttribute("code", o.code ?? ""), new XAttribute("description", o.description ?? "")))));
            foreach (Element e in new FilteredElementCollector(doc).WhereElementIsNotElementType())
                root.Add(new XElement("Element", new XAttribute("Id", e.Id.Value), new XAttribute("Category", e.Category?.Name ?? ""), new XAttribute("Name", e.Name ?? "")));
            using (stream) new XDocument(root).Save(stream);
        }
    }
}
