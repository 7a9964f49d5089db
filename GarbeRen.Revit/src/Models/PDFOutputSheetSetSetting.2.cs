/*
 * Plain data holder for one sheet set's PDF detail-sheet placement: the set name, the insert
 * position and the anchor sheet number, with no change notification. The constructor's defaults,
 * empty strings and AtEnd, match the defaults registered on PDFOutputSheetSetRow, so a new setting
 * and a new row start out the same.
 */
using GarbeRen.Common;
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
