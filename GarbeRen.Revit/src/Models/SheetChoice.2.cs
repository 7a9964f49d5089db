/*
 * Holds one sheet entry as plain CLR properties with no change notification, and builds a display
 * label from its number, name and set membership.
 */
using System.Diagnostics;

namespace GarbeRen.Revit.Models
{
    public class SheetChoice
    {
        /// <summary>
        /// Hiding the backing fields in the debugger leaves only the properties visible in watch
        /// windows.
        /// </summary>
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private string _SheetNumber;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private string _SheetName;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private bool _IsInSet;

        public SheetChoice()
        {
            SheetNumber = string.Empty;
            SheetName = string.Empty;
            // A new choice counts as in the set, so DisplayText has no suffix until IsInSet is
            // cleared.
            IsInSet = true;
        }

        public string SheetNumber
        {
            get => _SheetNumber;
            set => _SheetNumber = value;
        }

        public string SheetName
        {
            get => _SheetName;
            set => _SheetName = value;
        }

        public bool IsInSet
        {
            get => _IsInSet;
            set => _IsInSet = value;
        }

        public string DisplayText
        {
            get
            {
                // Example: number A101, name Floor Plan and IsInSet false give "A101 - Floor Plan
                // (not in this set)"; a blank or whitespace-only name drops the dash part.
                string text = SheetNumber;
                if (!string.IsNullOrWhiteSpace(SheetName))
                    text = text + " - " + SheetName;
                if (!IsInSet)
                    text = text + "  (not in this set)";
                return text;
            }
        }
    }
}
