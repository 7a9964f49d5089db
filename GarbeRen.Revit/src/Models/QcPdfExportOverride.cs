/*
 * Holds two Revit element ids, one for a view/sheet set and one for a PDF export settings element.
 * Both are plain get/set properties with no validation, and both start as null.
 */
using Autodesk.Revit.DB;

namespace GarbeRen.Revit.Models
{
    public class QcPdfExportOverride
    {
        private ElementId _ViewSheetSetId;
        public ElementId ViewSheetSetId
        {
            get
            {
                return _ViewSheetSetId;
            }
            set
            {
                _ViewSheetSetId = value;
            }
        }

        private ElementId _ExportPDFSettingsId;
        public ElementId ExportPDFSettingsId
        {
            get
            {
                return _ExportPDFSettingsId;
            }
            set
            {
                _ExportPDFSettingsId = value;
            }
        }
    }
}
