/*
 * Represents one sheet set row in the PDF output settings: the set name, whether it is checked,
 * where a detail sheet goes (at start, at end or after a chosen sheet) and the sheets that can be
 * picked as that anchor. Sheets enter AvailableSheets through AddSheet or
 * EnsureSheetNumberAvailable, and both skip blank numbers and numbers already listed, ignoring
 * case. Each time InsertPosition changes, OnInsertPositionChanged calls EnsureAnchorSelected,
 * which fills an empty anchor with the first listed sheet.
 */
using Autodesk.Revit.DB.ExtensibleStorage;
using GarbeRen.Common;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.Linq;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class PDFOutputSheetSetRow : DependencyObject
    {
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private ObservableCollection<SheetChoice> _AvailableSheets;

        /// <summary>
        /// A single static read-only list of the three insert positions, shared by every row
        /// through InsertPositions.
        /// </summary>
        private static readonly ReadOnlyCollection<DetailSheetInsertPosition> AllInsertPositions =
            new ReadOnlyCollection<DetailSheetInsertPosition>(
                new List<DetailSheetInsertPosition>
                {
                    DetailSheetInsertPosition.AtStart,
                    DetailSheetInsertPosition.AtEnd,
                    DetailSheetInsertPosition.AfterSheet
                });

        public static readonly DependencyProperty SheetSetNameProperty =
            DependencyProperty.Register(
                nameof(SheetSetName),
                typeof(string),
                typeof(PDFOutputSheetSetRow),
                new PropertyMetadata(string.Empty));

        public static readonly DependencyProperty IsCheckedProperty =
            DependencyProperty.Register(
                nameof(IsChecked),
                typeof(bool),
                typeof(PDFOutputSheetSetRow),
                new PropertyMetadata(false));

        public static readonly DependencyProperty InsertPositionProperty =
            DependencyProperty.Register(
                nameof(InsertPosition),
                typeof(DetailSheetInsertPosition),
                typeof(PDFOutputSheetSetRow),
                new PropertyMetadata(DetailSheetInsertPosition.AtEnd, OnInsertPositionChanged));

        public static readonly DependencyProperty AfterSheetNumberProperty =
            DependencyProperty.Register(
                nameof(AfterSheetNumber),
                typeof(string),
                typeof(PDFOutputSheetSetRow),
                new PropertyMetadata(string.Empty));

        public PDFOutputSheetSetRow()
        {
            _AvailableSheets = new ObservableCollection<SheetChoice>();
        }

        public IEnumerable<DetailSheetInsertPosition> InsertPositions
        {
            get { return AllInsertPositions; }
        }

        public string SheetSetName
        {
            get { return (string)GetValue(SheetSetNameProperty); }
            set { SetValue(SheetSetNameProperty, value); }
        }

        public bool IsChecked
        {
            get { return (bool)GetValue(IsCheckedProperty); }
            set { SetValue(IsCheckedProperty, value); }
        }

        static void OnInsertPositionChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug(nameof(PDFOutputSheetSetRow) + "." + nameof(OnInsertPositionChanged));

            PDFOutputSheetSetRow row = d as PDFOutputSheetSetRow;
            if (row == null) return;

            row.EnsureAnchorSelected();
        }

        /// <summary>
        /// Sets AfterSheetNumber only when the position is AfterSheet, no anchor is set yet and at
        /// least one sheet is listed. For example, with A101 and then A102 listed and a blank
        /// anchor, it picks A101. It runs on its own only when the position changes, so if sheets
        /// are added after AfterSheet was chosen, callers must call it again to fill the anchor.
        /// </summary>
        public void EnsureAnchorSelected()
        {
            Logger.LogDebug(nameof(PDFOutputSheetSetRow) + "." + nameof(EnsureAnchorSelected));

            if (InsertPosition != DetailSheetInsertPosition.AfterSheet)
                return;
            if (!string.IsNullOrWhiteSpace(AfterSheetNumber))
                return;
            if (AvailableSheets.Count == 0)
                return;

            AfterSheetNumber = AvailableSheets[0].SheetNumber;
        }

        public DetailSheetInsertPosition InsertPosition
        {
            get { return (DetailSheetInsertPosition)GetValue(InsertPositionProperty); }
            set { SetValue(InsertPositionProperty, value); }
        }

        public string AfterSheetNumber
        {
            get { return (string)GetValue(AfterSheetNumberProperty); }
            set { SetValue(AfterSheetNumberProperty, value); }
        }

        /// <summary>
        /// Get-only: the same collection instance lasts as long as the row, and only its contents
        /// change.
        /// </summary>
        public ObservableCollection<SheetChoice> AvailableSheets
        {
            get { return _AvailableSheets; }
        }

        public void AddSheet(string sheetNumber, string sheetName)
        {
            Logger.LogDebug(nameof(PDFOutputSheetSetRow) + "." + nameof(AddSheet));

            if (string.IsNullOrWhiteSpace(sheetNumber))
                return;

            // Duplicates are found without regard to case and the first entry wins, so a number
            // already added by EnsureSheetNumberAvailable keeps IsInSet false and no name even if
            // AddSheet is called for it later.
            if (FindSheet(sheetNumber) != null)
                return;

            AvailableSheets.Add(new SheetChoice
            {
                SheetNumber = sheetNumber,
                SheetName = sheetName,
                IsInSet = true
            });
        }

        // Ensures that a sheet number is available in AvailableSheets, adding it if necessary.
        public void EnsureSheetNumberAvailable(string sheetNumber)
        {
            Logger.LogDebug(nameof(PDFOutputSheetSetRow) + "." + nameof(EnsureSheetNumberAvailable));

            if (string.IsNullOrWhiteSpace(sheetNumber))
                return;
            if (FindSheet(sheetNumber) != null)
                return;
            // Added with no name and with IsInSet false, so a sheet number can be offered as a
            // choice even when it is not one of the set's own sheets.
            AvailableSheets.Add(new SheetChoice { SheetNumber = sheetNumber, IsInSet = false });
        }

        private SheetChoice FindSheet(string sheetNumber)
        {
            Logger.LogDebug(nameof(PDFOutputSheetSetRow) + "." + nameof(FindSheet));

            // Searches the list in order using an ordinal, case-insensitive comparison, so "a101"
            // matches "A101"; returns null when nothing matches.
            return AvailableSheets.FirstOrDefault(s =>
                string.Equals(s.SheetNumber, sheetNumber, StringComparison.OrdinalIgnoreCase));
        }
    }
}
