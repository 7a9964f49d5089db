/*
 * Backs one row of a PDF output list in a WPF view: a sheet set name, a check flag, an insert
 * position and the sheet number used as the anchor. AvailableSheets holds the row's sheet choices.
 * AddSheet fills it with sheets in the set, and EnsureSheetNumberAvailable adds extra numbers;
 * both skip blanks and case-insensitive duplicates. When InsertPosition changes, a callback runs
 * EnsureAnchorSelected, which picks the first available sheet if AfterSheet is chosen and no
 * anchor is set. Adding sheets later does not pick an anchor by itself, so callers can call
 * EnsureAnchorSelected again.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.Linq;
using System.Windows;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Models
{
    public class PDFOutputSheetSetRow : DependencyObject
    {
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private ObservableCollection<SheetChoice> _AvailableSheets;

        /// <summary>
        /// One shared, read-only list of the three positions, exposed through InsertPositions. Its
        /// order is the order callers enumerate.
        /// </summary>
        private static readonly ReadOnlyCollection<DetailSheetInsertPosition> AllInsertPositions =
            new ReadOnlyCollection<DetailSheetInsertPosition>(new List<DetailSheetInsertPosition> { DetailSheetInsertPosition.AtStart, DetailSheetInsertPosition.AtEnd, DetailSheetInsertPosition.AfterSheet });

        public static readonly DependencyProperty SheetSetNameProperty = DependencyProperty.Register(nameof(SheetSetName), typeof(string),
            typeof(PDFOutputSheetSetRow), new PropertyMetadata((object)string.Empty));

        public static readonly DependencyProperty IsCheckedProperty = DependencyProperty.Register(nameof(IsChecked), typeof(bool),
            typeof(PDFOutputSheetSetRow), new PropertyMetadata((object)false));

        /// <summary>
        /// Defaults to AtEnd, so the change callback does not run for a new row until a different
        /// position is set.
        /// </summary>
        public static readonly DependencyProperty InsertPositionProperty = DependencyProperty.Register(nameof(InsertPosition), typeof(DetailSheetInsertPosition),
            typeof(PDFOutputSheetSetRow), new PropertyMetadata((object)DetailSheetInsertPosition.AtEnd, OnInsertPositionChanged));

        public static readonly DependencyProperty AfterSheetNumberProperty = DependencyProperty.Register(nameof(AfterSheetNumber), typeof(string),
            typeof(PDFOutputSheetSetRow), new PropertyMetadata((object)string.Empty));

        /// <summary>
        /// The sheet collection is created once here, and AvailableSheets has no setter, so
        /// anything bound to it keeps the same instance for the life of the row.
        /// </summary>
        public PDFOutputSheetSetRow() => _AvailableSheets = new ObservableCollection<SheetChoice>();

        public IEnumerable<DetailSheetInsertPosition> InsertPositions => PDFOutputSheetSetRow.AllInsertPositions;

        public string SheetSetName
        {
            get => Conversions.ToString(GetValue(SheetSetNameProperty));
            set => SetValue(SheetSetNameProperty, (object)value);
        }

        public bool IsChecked
        {
            get => Conversions.ToBoolean(GetValue(IsCheckedProperty));
            set => SetValue(IsCheckedProperty, (object)value);
        }

         /// <summary>
         /// WPF raises this only when the stored value actually changes, whether it was set through
         /// the property or by a binding.
         /// </summary>
         static void OnInsertPositionChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(PDFOutputSheetSetRow)}.{nameof(OnInsertPositionChanged)}");
            if (d is not PDFOutputSheetSetRow row)
                return;
            row.EnsureAnchorSelected();
        }


        /// <summary>
        /// Leaves the anchor alone unless the position is AfterSheet, AfterSheetNumber is blank or
        /// whitespace, and at least one sheet exists. For example, with sheets A101 and A102 and an
        /// empty anchor, switching to AfterSheet sets AfterSheetNumber to A101.
        /// </summary>
        public void EnsureAnchorSelected()
        {
            Logger.LogDebug($"{nameof(PDFOutputSheetSetRow)}.{nameof(EnsureAnchorSelected)}");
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
            get => (DetailSheetInsertPosition)Conversions.ToInteger(GetValue(InsertPositionProperty));
            set => SetValue(InsertPositionProperty, (object)value);
        }

        public string AfterSheetNumber
        {
            get => Conversions.ToString(GetValue(AfterSheetNumberProperty));
            set => SetValue(AfterSheetNumberProperty, (object)value);
        }

        public ObservableCollection<SheetChoice> AvailableSheets => _AvailableSheets;

        /// <summary>
        /// Blank numbers are ignored, as are numbers already present when compared ignoring case.
        /// Adding A101 after a101 changes nothing, and the existing entry's IsInSet is not updated.
        /// </summary>
        public void AddSheet(string sheetNumber, string sheetName)
        {
            Logger.LogDebug($"{nameof(PDFOutputSheetSetRow)}.{nameof(AddSheet)}");

            if (string.IsNullOrWhiteSpace(sheetNumber))
                return;

            if (FindSheet(sheetNumber) is not null)
                return;

            AvailableSheets.Add(new SheetChoice
            {
                SheetNumber = sheetNumber,
                SheetName = sheetName,
                IsInSet = true
            });
        }

        /// <summary>
        /// Adds a nameless choice with IsInSet false for a number outside the set. If this runs
        /// before AddSheet for the same number, the later AddSheet is skipped and the entry keeps
        /// IsInSet false.
        /// </summary>
        public void EnsureSheetNumberAvailable(string sheetNumber)
        {
            Logger.LogDebug($"{nameof(PDFOutputSheetSetRow)}.{nameof(EnsureSheetNumberAvailable)}");
            if (string.IsNullOrWhiteSpace(sheetNumber))
                return;

            if (FindSheet(sheetNumber) is not null)
                return;

            AvailableSheets.Add(new SheetChoice
            {
                SheetNumber = sheetNumber,
                IsInSet = false
            });
        }

        /// <summary>
        /// Returns the first choice whose number matches ignoring case, or null when none does.
        /// </summary>
        private SheetChoice? FindSheet(string sheetNumber)
        {
            Logger.LogDebug($"{nameof(PDFOutputSheetSetRow)}.{nameof(FindSheet)}");
            return AvailableSheets.FirstOrDefault(s => string.Equals(s.SheetNumber, sheetNumber, StringComparison.OrdinalIgnoreCase));
        }
    }
}
