/*
 * Carries a pair of Revit element ids, a view sheet set and a PDF export settings element, as a
 * plain holder with no validation or defaults; both ids stay null until assigned.
 */
using Autodesk.Revit.DB;

namespace GarbeRen.Revit.Models
{
    public class QcPdfExportOverride
    {
        /// <summary>
        /// Hidden from the debugger so that only the public properties show when an instance is
        /// inspected.
        /// </summary>
        [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
        private ElementId _ViewSheetSetId;

        [System.Diagnostics.DebuggerBrowsable(System.Diagnostics.DebuggerBrowsableState.Never)]
        private ElementId _ExportPDFSettingsId;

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
