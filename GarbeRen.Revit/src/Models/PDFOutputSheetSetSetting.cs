/*
 * Holds a sheet set's name, insert position and anchor sheet number as plain properties with no
 * change notification. They start at empty, AtEnd and empty, the same defaults
 * PDFOutputSheetSetRow registers for its matching dependency properties.
 */
using System.Diagnostics;

namespace GarbeRen.Revit.Models
{
    public class PDFOutputSheetSetSetting
    {
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private string _SheetSetName;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private DetailSheetInsertPosition _InsertPosition;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private string _AfterSheetNumber;

        public PDFOutputSheetSetSetting()
        {
            SheetSetName = string.Empty;
            InsertPosition = DetailSheetInsertPosition.AtEnd;
            AfterSheetNumber = string.Empty;
        }

        public string SheetSetName { get => _SheetSetName; set => _SheetSetName = value; }
        public DetailSheetInsertPosition InsertPosition { get => _InsertPosition; set => _InsertPosition = value; }
        public string AfterSheetNumber { get => _AfterSheetNumber; set => _AfterSheetNumber = value; }
    }
}
