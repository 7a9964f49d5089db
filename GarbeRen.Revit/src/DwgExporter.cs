/*
 * Exports Revit views to DWG through Document.Export and records each export. ProcessExportedView
 * reads the flattened-sheet and sheet-by-element project settings and calls ExportViewToDWG. It
 * then writes a metadata XML beside the document for each export that reported success. When an
 * option set is given, it also appends the expected DWG path to the caller's link list. A
 * flattened sheet is named from its title through GetSheetExportName, and every other export uses
 * the supplied export file name. IsViewEligibleForExport separately decides whether a view matches
 * the export list and an option set.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;
using GarbeRen.Common;
using GarbeRen.Common.Models;

namespace GarbeRen.Revit
{
    public class DwgExporter
    {
        public DwgExporter() { }

        /// <summary>Process a single exported view: export DWG, save XML, and optionally extend project model.</summary>
        /// <param name="predefinedOptions">Optional pre-built DWGExportOptions used for the flattened sheet export.
        /// When null, new default DWGExportOptions are used.</param>
        public static void ProcessExportedView(
            Document doc, View v,
            IList<ElementId> ExportView,
            string ExportFileName, System.IO.FileInfo fiDoc,
            DWGExportOptions deo, RevitProjectFile rpf, OptSet ost,
            List<FileModel> dwgLinks,
            DWGExportOptions predefinedOptions = null)
        {
            Logger.LogDebug($"{nameof(DwgExporter)}.{nameof(ProcessExportedView)}");
            bool FlattenedSheet = SettingTools.GetBoolProjectSetting(doc, SchemaProvider.FlattenedSheetSchema());
            bool SheetByElement = SettingTools.GetSheetByElementSetting(doc);

            // This goes in as ExportViewToDWG's last argument, so it only drives the merged sheet
            // export; deo is what the regular export uses.
            DWGExportOptions dwgOptions = predefinedOptions ?? new DWGExportOptions();
            (bool exportDwges, bool exportDwgs) = ExportViewToDWG(
                doc, v, ExportView, ExportFileName, fiDoc.DirectoryName, deo, FlattenedSheet, SheetByElement, dwgOptions);

            // The first flag covers the merged sheet export or the ordinary export, and its XML is
            // written by the sheet-name-aware writer. The second flag is set only by the extra
            // full export in the sheet-by-element case, and that export gets the save-and-clean
            // writer.
            if (exportDwges)
                SaveExportedViewMetadataXml(v, rpf, ExportFileName, fiDoc, FlattenedSheet);
            if (exportDwgs)
                SaveExportedViewMetadataXml2(v, rpf, ExportFileName, fiDoc);

            // Runs whether or not either export reported success.
            AddExportedDwgFileModel(v, ExportFileName, fiDoc, FlattenedSheet, ost, dwgLinks);
        }

        public static void AddExportedDwgFileModel(View v, string ExportFileName, System.IO.FileInfo fiDoc, bool FlattenedSheet, OptSet ost, List<FileModel> dwgLinks)
        {
            Logger.LogDebug($"{nameof(DwgExporter)}.{nameof(AddExportedDwgFileModel)}");
            string sheetName = GetSheetExportName(v);
            // Nothing is recorded when there is no option set.
            if (ost != null)
            {
                FileModel fm = new FileModel();
                fm.FilePath = fiDoc.DirectoryName + "\\" + ExportFileName + ".dwg";
                // This tests the exact runtime type name. A flattened sheet's DWG was written
                // under the sheet export name, so the link points there, even in the
                // sheet-by-element case where an export-name DWG is also written.
                if (v.GetType().Name == "ViewSheet")
                    if (FlattenedSheet)
                        fm.FilePath = fiDoc.DirectoryName + "\\" + sheetName + ".dwg";
                dwgLinks.Add(fm);
            }
        }

        public static void SaveExportedViewMetadataXml2(View v, RevitProjectFile rpf, string ExportFileName, System.IO.FileInfo fiDoc)
        {
            Logger.LogDebug($"{nameof(DwgExporter)}.{nameof(SaveExportedViewMetadataXml2)}");
            ExportedViewDao exportedViewXml = ExportedViewFactory.Create();
            ViewDto viewModel = ViewFactory.CreateView(v);
            XDocument doc = exportedViewXml.BuildExportedViewXDocument(viewModel, rpf, ExportFileName);
            string xmlName = fiDoc.DirectoryName + "\\" + ExportFileName + ".xml";
            // For sheets the save-and-clean call also receives the bare XML file name; other views
            // are saved directly.
            if (v.GetType().Name == "ViewSheet")
                exportedViewXml.SaveAndCleanExportedViewXml(doc, xmlName, ExportFileName + ".xml");
            else
            {
                exportedViewXml.SaveExportedViewXml(doc, xmlName);
            }
        }

        public static void SaveExportedViewMetadataXml(View v, RevitProjectFile rpf, string ExportFileName, System.IO.FileInfo fiDoc, bool FlattenedSheet)
        {
            Logger.LogDebug($"{nameof(DwgExporter)}.{nameof(SaveExportedViewMetadataXml)}");
            string sheetName = GetSheetExportName(v);
            ExportedViewDao exportedViewXml = ExportedViewFactory.Create();
            ViewDto viewModel = ViewFactory.CreateView(v);
            XDocument doc = exportedViewXml.BuildExportedViewXDocument(viewModel, rpf, ExportFileName);

            string xmlName;
            // Matches the name ExportViewToDWG gave the merged sheet DWG, so the DWG and its XML
            // share a base name.
            if (v.GetType().Name == "ViewSheet" && FlattenedSheet)
                xmlName = fiDoc.DirectoryName + "\\" + sheetName + ".xml";
            else
            {
                xmlName = fiDoc.DirectoryName + "\\" + ExportFileName + ".xml";
            }

            exportedViewXml.SaveExportedViewXml(doc, xmlName);
        }

        public static string GetSheetExportName(View view)
        {
            Logger.LogDebug($"{nameof(DwgExporter)}.{nameof(GetSheetExportName)}");
            // A null view or an empty title yields an empty string.
            if (view == null || string.IsNullOrEmpty(view.Title))
                return string.Empty;

            // Only the text after the first colon is used, so "Sheet: A101 - Plan" gives "Sheets -
            // A101 - Plan" and "a:b:c" gives "Sheets - b". A title with no colon is used whole,
            // trimmed.
            string[] SheetParts = view.Title.Split(':');

            if (SheetParts.Length > 1)
                return "Sheets - " + SheetParts[1].Trim();
            else
            {
                return "Sheets - " + view.Title.Trim();
            }
        }

        /// <summary>Export a view to DWG, handling flattened/sheet-by-element cases.</summary>
        public static (bool exportDwges, bool exportDwgs) ExportViewToDWG(
            Document doc,
            View view,
            IList<ElementId> exportViewIds,
            string exportFileName,
            string directoryName,
            DWGExportOptions dwgOptions,
            bool flattenedSheet,
            bool sheetByElement,
            DWGExportOptions predefinedOptions = null)
        {
            Logger.LogDebug($"{nameof(DwgExporter)}.{nameof(ExportViewToDWG)}");
            // exportDwgs becomes true only for a sheet with both the flattened and
            // sheet-by-element settings on.
            bool exportDwges = false;
            bool exportDwgs = false;
            string sheetName = GetSheetExportName(view);

            // predefinedOptions takes priority for the flattened sheet export; otherwise new default options are used.
            DWGExportOptions options = predefinedOptions ?? new DWGExportOptions();

            if (view.GetType().Name == "ViewSheet")
            {
                if (flattenedSheet && sheetByElement)
                {
                    options.LineScaling = LineScaling.ViewScale;
                    options.MergedViews = true;
                    List<ElementId> exportSheet = new List<ElementId>();
                    // Needs at least one ID in exportViewIds; only the first one goes into the
                    // merged export.
                    exportSheet.Add(exportViewIds[0]);
                    exportDwges = doc.Export(directoryName, sheetName, exportSheet, options);
                    // A second export of the full ID list with the regular options, under the
                    // export file name, producing a DWG alongside the merged one.
                    exportDwgs = doc.Export(directoryName, exportFileName, exportViewIds, dwgOptions);
                }
                else if (flattenedSheet)
                {
                    options.LineScaling = LineScaling.ViewScale;
                    options.MergedViews = true;
                    List<ElementId> exportSheet = new List<ElementId>();
                    exportSheet.Add(exportViewIds[0]);
                    exportDwges = doc.Export(directoryName, sheetName, exportSheet, options);
                }
                else
                {
                    exportDwges = doc.Export(directoryName, exportFileName, exportViewIds, dwgOptions);
                }
            }
            else
            {
                // Non-sheet views ignore both settings.
                exportDwges = doc.Export(directoryName, exportFileName, exportViewIds, dwgOptions);
            }

            return (exportDwges, exportDwgs);
        }

        public static bool IsViewEligibleForExport(View v, OptSet ost, List<GarbeRen.Revit.Models.ViewModel> ExportViews)
        {
            Logger.LogDebug($"{nameof(DwgExporter)}.{nameof(IsViewEligibleForExport)}");
            // A null or empty ExportViews list skips this filter entirely.
            if (ExportViews != null && ExportViews.Count > 0)
            {
                // With no option set only the view name has to match; both comparisons ignore
                // case.
                var found = ExportViews.Any(vmTmp =>
                    (ost == null || vmTmp.OptSetCode.Equals(ost.Code, StringComparison.OrdinalIgnoreCase)) &&
                    vmTmp.SourceViewName.Equals(v.Name, StringComparison.OrdinalIgnoreCase));

                if (!found) return false;
            }

            if (ost != null)
            {
                // The view's own extensible-storage entity must be valid and must list the option
                // set code.
                GarbeRen.DataIsolation.DTOs.SchemaDto schemaDto = SchemaProvider.ExportViewOptionSetsSchema();
                GarbeRen.DataIsolation.Interfaces.IElementDao elementDao = ElementDaoFactory.Create(v);
                GarbeRen.DataIsolation.Interfaces.IEntityDao entityDao = elementDao.GetEntity(schemaDto);

                if (!entityDao.IsValid())
                    return false;

                var optionSets = entityDao.Get<IList<string>>("OptionSets");
                // Contains uses default string equality, so this code match is case-sensitive,
                // unlike the list match above.
                if (optionSets == null || !optionSets.Contains(ost.Code))
                    return false;
            }

            return true;
        }

        public static string GetExportFileName(View view, OptSet ost, bool mirror)
        {
            Logger.LogDebug($"{nameof(DwgExporter)}.{nameof(GetExportFileName)}");

            // For example, sheet number "A101", view name "Plan" and code "X" give "A101-Plan-X",
            // or "A101-Plan-M-X" when mirror is true.
            var sheetNum = view.get_Parameter(BuiltInParameter.SHEET_NUMBER).AsString();
            string export = sheetNum + "-" + view.Name;

            // Without an option set the solved extension constant is appended instead of a code.
            if (ost == null)
                export += GarbeRenDefaults.SolvedExtension;
            else
            {
                if (mirror) export += "-M-" + ost.Code;
                else
                {
                    export += "-" + ost.Code;
                }
            }

            return export;
        }
    }

    public struct FileCopyResult
    {
        public string SourcePath { get; set; }
        public string DestinationPath { get; set; }
        public bool Success { get; set; }
        public string ErrorMessage { get; set; }
    }
}
