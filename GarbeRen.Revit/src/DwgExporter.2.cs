/*
 * Exports a Revit view to DWG, writes an XML metadata file beside each DWG it produced, and
 * records the expected DWG path in a list of file models. ProcessExportedView drives the sequence:
 * it reads the flattened-sheet and sheet-by-element project settings once, calls ExportViewToDWG,
 * which returns two success flags, writes one metadata XML per true flag, then adds a FileModel.
 * For a flattened sheet, the DWG, the XML and the tracked path are all named by
 * GetSheetExportName; otherwise they use the caller's export file name. IsViewEligibleForExport
 * and GetExportFileName are separate helpers for choosing views and naming output.
 */
using Autodesk.Revit.DB;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Web;
using System.Xml.Linq;

namespace GarbeRen.Revit
{
    public class DwgExporter
    {
        public DwgExporter()
        {
        }

        public static void ProcessExportedView(Document doc, View v, IList<ElementId> ExportView, string ExportFileName, FileInfo fiDoc, DWGExportOptions deo, RevitProjectFile rpf, OptSet ost, List<FileModel> dwgLinks, DWGExportOptions predefinedOptions = null)
        {
            const string METHOD = "ProcessExportedView";
            Logger.LogDebug($"{typeof(DwgExporter).Name}.{METHOD}");
            // Both settings are read once here and passed down, so the export, the XML naming and
            // the tracked path all follow the same choice of file name.
            bool flattenedSheetOption = SettingTools.GetBoolProjectSetting(doc, SchemaProvider.FlattenedSheetSchema());
            bool setSheetByElement = SettingTools.GetSheetByElementSetting(doc);

            // This object reaches ExportViewToDWG as its predefinedOptions, so that method's own
            // fallback never runs from this caller. The LineScaling and MergedViews changes made
            // there land on the caller's predefinedOptions object when one is given.
            DWGExportOptions dwgOptions = predefinedOptions != null ? predefinedOptions : new DWGExportOptions();

            // Export the view
            var (exportDWG, exportDWG2) = ExportViewToDWG(doc, v,ExportView, ExportFileName, fiDoc.DirectoryName,deo,flattenedSheetOption,setSheetByElement,dwgOptions);

            // The first flag covers the main export, which for a flattened sheet is the file named
            // by GetSheetExportName. The XML name is chosen by the same rule.
            if (exportDWG)
                SaveExportedViewMetadataXml(v, rpf, ExportFileName, fiDoc, flattenedSheetOption);

            // The second flag is only set when a sheet is both flattened and exported by element.
            // That run writes an extra DWG under ExportFileName, so a second XML is written under
            // that name.
            if (exportDWG2)
                SaveExportedViewMetadataXmlPerView(v, rpf, ExportFileName, fiDoc);

            // Track the exported DWG
            AddExportedDwgFileModel(v, ExportFileName, fiDoc, flattenedSheetOption, ost, dwgLinks);


        }

        public static void AddExportedDwgFileModel(View v, string ExportFileName, FileInfo fiDoc, bool FlattenedSheet, OptSet ost, List<FileModel> dwgLinks)
        {
            const string METHOD = "AddExportedDwgFileModel";
            Logger.LogDebug($"{typeof(DwgExporter).Name}.{METHOD}");


            // Computed even when it goes unused, because the file path below depends on the view
            // type and the flattened flag.
            string sheetExportName = GetSheetExportName(v);

            // Without an option set nothing is tracked. When ost is set, dwgLinks must be
            // non-null.
            if (ost != null)
            {
                FileModel fmTmp = new FileModel();
                // Example: directory C:\Out and name A101-Plan-OS1 give C:\Out\A101-Plan-OS1.dwg.
                fmTmp.FilePath = string.Concat(fiDoc.DirectoryName, @"\", ExportFileName, ".dwg");
                // The runtime type name must be exactly ViewSheet. Only a flattened sheet switches
                // to the sheet-based name, matching the file ExportViewToDWG writes in that case.
                if (v.GetType().Name == "ViewSheet")
                    if (FlattenedSheet) fmTmp.FilePath = string.Concat(fiDoc.DirectoryName, @"\", sheetExportName, ".dwg");
                dwgLinks.Add(fmTmp);
            }



        }

        /// <summary>
        /// Writes the XML for the per-view DWG, always named after ExportFileName. It is used for
        /// the second export of a flattened sheet-by-element sheet.
        /// </summary>
        public static void SaveExportedViewMetadataXmlPerView(View v, RevitProjectFile rpf, string ExportFileName, FileInfo fiDoc)
        {
            const string METHOD = "SaveExportedViewMetadataXmlPerView";
            Logger.LogDebug($"{typeof(DwgExporter).Name}.{METHOD}");


            // Create a new instance of ExportedViewsDao
            ExportedViewDao evDao = ExportedViewFactory.Create();
            ViewDto viewDto = ViewFactory.CreateView(v);
            // Build the export view XML document
            XDocument exportViewXDoc = evDao.BuildExportedViewXDocument(viewDto, rpf, ExportFileName);

            // Define the XML file path
            string fpXml = fiDoc.DirectoryName + "\\" + ExportFileName + ".xml";

            // Sheets go through the save-and-clean call, which also receives the bare XML file
            // name. Other views are saved as is.
            if (v.GetType().Name == "ViewSheet")
                evDao.SaveAndCleanExportedViewXml(exportViewXDoc, fpXml,ExportFileName+".xml");
            else
            {
                // Save the exported view XML
                evDao.SaveExportedViewXml(exportViewXDoc, fpXml);
            }
        }

        /// <summary>
        /// Writes the XML for the main export. For a flattened sheet it takes the sheet-based name,
        /// so it sits beside the DWG produced by the flattened export.
        /// </summary>
        public static void SaveExportedViewMetadataXml(View v, RevitProjectFile rpf, string ExportFileName, FileInfo fiDoc, bool FlattenedSheet)
        {
            const string METHOD = "SaveExportedViewMetadataXml";
            Logger.LogDebug($"{typeof(DwgExporter).Name}.{METHOD}");



            // Create a string for the sheet name
            var sheetExportName = GetSheetExportName(v);
           

            // Create a new instance of ExportedViewsDao
            ExportedViewDao evDao = ExportedViewFactory.Create();
            ViewDto viewDto = ViewFactory.CreateView(v);

            // Build the export view XML document
            XDocument exportViewXDoc = evDao.BuildExportedViewXDocument(viewDto, rpf, ExportFileName);

            // Define the XML file path
            string fpXml = "";
            // This mirrors the DWG naming in ExportViewToDWG and AddExportedDwgFileModel. If one
            // of them changes, the XML and the DWG names no longer match.
            if (v.GetType().Name == "ViewSheet" && FlattenedSheet)
                fpXml = fiDoc.DirectoryName + "\\" + sheetExportName + ".xml";
            else
            {
                fpXml = fiDoc.DirectoryName + "\\" + ExportFileName + ".xml";
            }

            // Save the exported view XML
            evDao.SaveExportedViewXml(exportViewXDoc, fpXml);
        }

        /// <summary>
        /// Builds the file name used for flattened sheet output from the view title.
        /// </summary>
        public static string GetSheetExportName(View view)
        {
            const string METHOD = "GetSheetExportName";
            Logger.LogDebug($"{typeof(DwgExporter).Name}.{METHOD}");

            // A null view or an empty title gives an empty string, not a prefixed name.
            if (view == null || string.IsNullOrEmpty(view.Title)) return string.Empty;

            // Only the text after the first colon is used. For example, "Sheet: A101 - Plan" gives
            // "Sheets - A101 - Plan", and "a:b:c" gives "Sheets - b".
            var st = view.Title.Split(':');
            // With no colon, the whole trimmed title is used. For example, " Plan " gives "Sheets
            // - Plan".
            if (st.Length > 1) return "Sheets - " + st[1].Trim();
            return "Sheets - " + view.Title.Trim();
        }

        /// <summary>
        /// Returns (main export succeeded, extra per-view export succeeded). The second value is
        /// true only on the flattened, sheet-by-element sheet path. dwgOptions is used for per-view
        /// exports and predefinedOptions for flattened exports.
        /// </summary>
        public static (bool, bool) ExportViewToDWG(Document doc, View view, IList<ElementId> exportViewIds, string exportFileName, string directoryName, DWGExportOptions dwgOptions, bool flattenedSheet, bool sheetByElement, DWGExportOptions predefinedOptions = null)
        {
            const string METHOD = "ExportViewToDWG";
            Logger.LogDebug($"{typeof(DwgExporter).Name}.{METHOD}");

            bool flag = false;
            bool flag2 = false;

            string sheetExportName = GetSheetExportName(view);

            DWGExportOptions dwgOptions2 = predefinedOptions != null? predefinedOptions : new DWGExportOptions();
        



            // A sheet is handled three ways: flattened with a per-view export added, flattened
            // only, or per view. Any non-sheet view is exported once with the caller's options.
            if (view.GetType().Name == "ViewSheet")
                if (flattenedSheet && sheetByElement)
                {
                    // The flattened export uses paper-space line scaling and merges the sheet's
                    // views into one drawing.
                    dwgOptions2.LineScaling = LineScaling.PaperSpace;
                    dwgOptions2.MergedViews = true;

                    // Only the first id is exported in flattened mode, so exportViewIds must hold
                    // at least one id; the sheet id is expected first.
                    List<ElementId> exportViews = new List<ElementId>();
                    exportViews.Add(exportViewIds[0]);

                    // Two files are written: the flattened sheet under the sheet-based name, then
                    // every id under exportFileName with the caller's options.
                    flag = doc.Export(directoryName, sheetExportName, exportViews, dwgOptions2);
                    flag2 = doc.Export(directoryName, exportFileName, exportViewIds, dwgOptions);
                }
                else if (flattenedSheet)
                {
                    dwgOptions2.LineScaling = LineScaling.PaperSpace;
                    dwgOptions2.MergedViews = true;

                    List<ElementId> exportViews = new List<ElementId>();
                    exportViews.Add(exportViewIds[0]);

                    flag = doc.Export(directoryName, sheetExportName, exportViews, dwgOptions2);
                }
                else // exporting individual views on a sheet
                {
                    // No flattening, so all ids are exported with the caller's options under
                    // exportFileName.
                    flag = doc.Export(directoryName, exportFileName, exportViewIds, dwgOptions);
                }
            else
            {
                // Non-sheet views are exported only once, so the second flag stays false.
                flag = doc.Export(directoryName, exportFileName, exportViewIds, dwgOptions);

            }

            return (flag, flag2);


        }


        /// <summary>
        /// Returns true only if the view passes both filters. An empty or null export list skips
        /// the first filter, and a null option set skips the second.
        /// </summary>
        public static bool IsViewEligibleForExport(View v, OptSet ost, List<ViewModel> ExportViews)
        {
            const string METHOD = "IsViewEligibleForExport";
            Logger.LogDebug($"{typeof(DwgExporter).Name}.{METHOD}");

            // Check 1: If the export list is populated, only export matching views
            if (ExportViews != null && ExportViews.Count > 0)
            {
                // Without an option set, only the view name is matched.
                bool included = ExportViews.Any(vmTmp =>
                    (ost == null || vmTmp.OptSetCode.Equals(ost.Code, StringComparison.OrdinalIgnoreCase)) &&
                    vmTmp.SourceViewName.Equals(v.Name, StringComparison.OrdinalIgnoreCase)
                );

                // With a non-empty list, a view is kept only if some entry matches its name, and
                // also the option set code when ost is given. Both comparisons ignore case.
                if (!included)
                    return false; // Skip views not in the export list
            }

            // Check 2: If an OptionSet is provided, verify if the view is eligible for that option set
            if (ost != null)
            {
                // The view must carry an entity in the export-view option-sets schema with an
                // "OptionSets" list that holds ost.Code.
                var schema = SchemaProvider.ExportViewOptionSetsSchema();
                IElementDao elementDao = ElementDaoFactory.Create(v);
                IEntityDao entityDao = elementDao.GetEntity(schema);

                // A view with no such entity is excluded whenever an option set is given.
                if (!entityDao.IsValid())
                    return false; // Skip if the entity doesn't exist

                // This lookup uses the list's own Contains, which is not given the
                // OrdinalIgnoreCase comparer used in the name match.
                IList<string> codeList = entityDao.Get<IList<string>>("OptionSets");

                // Ensure codeList is not null and contains the desired code
                if (codeList == null || !codeList.Contains(ost.Code))
                    return false; // Skip if the OS code isn't in the list
            }

            // If all checks pass, return true
            return true;
        }


        /// <summary>
        /// Builds the base export name from the sheet number and view name. Without an option set
        /// it appends SolvedExtension; with one it appends the code, marked with -M- when mirrored.
        /// </summary>
        public static string GetExportFileName(View view, OptSet ost, bool mirror)
        {
            const string METHOD = "GetExportFileName";
            Logger.LogDebug($"{typeof(DwgExporter).Name}.{METHOD}");

            string text = $"{view.get_Parameter(BuiltInParameter.SHEET_NUMBER).AsString()}-{view.Name}";
            
            if (ost == null)
                text += GarbeRenDefaults.SolvedExtension;
            else
            {
                // Example: sheet number A101, view Plan and code OS1 give A101-Plan-M-OS1 when
                // mirrored and A101-Plan-OS1 otherwise.
                if (mirror)
                    text = $"{text}-M-{ost.Code}";
                else
                    text = $"{text}-{ost.Code}";
            }

            return text;
        }
    }
}
