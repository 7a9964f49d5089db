/*
 * Fills every "Selected Options List" family instance in a Revit document with option codes, names
 * or both, writing them into the instance's text cell parameters named Col{column}Row{three-digit
 * row}. SolveTableOptions filters both incoming option lists and hands each instance to
 * ProcessTable. ProcessTable picks the master or selection list, reads the display mode, and sizes
 * rows, columns and column width, writing those sizes back to parameters. It then blanks the whole
 * grid and refills it column by column. No state is kept between calls, parameter writes need a
 * Revit transaction opened by the caller, and failures are logged and queued as failure messages
 * rather than thrown.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Autodesk.Revit.DB;
using GarbeRen.Common.Models;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit
{
   /// <summary>
   /// The class holds only constants; the size a table shows lives in its own Number Of Rows,
   /// Number Of Columns and ColumnWidth parameters, recomputed on every solve.
   /// </summary>
   [StandardModule]
   public static class SelectedOptionsListTools
   {
      #region CONSTANTS
      //types of supported displays
      private const string displayCode = "Code";
      private const string displayName = "Name";
      /// <summary>
      /// These mode strings are compared by lowering both sides, so case does not matter; Code is
      /// the fallback for any other mode string.
      /// </summary>
      private const string displayBoth = "Both";

      // Table grid dimensions - matches family parameter names Col{X}Row{Y}
      private const int MaxRowsPerColumn = 69;
      /// <summary>
      /// The grid holds at most 13 × 69 = 897 cells, which caps Code or Name mode, while Both mode
      /// is capped at 12 columns, or 6 pairs of 69, which is 414 options.
      /// </summary>
      private const int MaxColumns = 13;

      // Parameter names
      private const string ParamShowBoth = "ShowBoth";
      /// <summary>
      /// Read as integer flags where 1 means on; ShowBoth wins over ShowName, which wins over
      /// ShowCode.
      /// </summary>
      private const string ParamShowCode = "ShowCode";
      public const string ParamShowName = "ShowName";
      /// <summary>
      /// These are written with the computed counts so the family shows only as many rows and
      /// columns as were filled.
      /// </summary>
      public const string ParamNumberOfRows = "Number Of Rows";
      public const string ParamNumberOfColumns = "Number Of Columns";
      private const string ParamColumnWidth = "ColumnWidth";
      /// <summary>
      /// An instance with this flag at 1 lists the full ordered option list instead of the user's
      /// selections.
      /// </summary>
      private const string ParamMasterData = "MasterData";

      // Family name filter for finding tables
      private const string FamilyNameSelectedOptionsList = "Selected Options List";

      // Special option codes excluded from the listing
      private const string PseudoCodeAlways = "ALWAYS";
      /// <summary>
      /// Matched ignoring case when filtering, so lower-case or mixed-case spellings are excluded
      /// as well.
      /// </summary>
      private const string PseudoCodeMirror = "MIRROR";

      // Row height and margin constants
      private const double RowHeightInFeet = 0.020833; // 0.25 inch in feet
      /// <summary>
      /// The margin keeps the last row one inch above the title block's bottom edge, and each row
      /// is taken as a quarter inch tall when turning free height into a row count.
      /// </summary>
      private const double TitleBlockMarginInFeet = 0.08333333; // 1 inch in feet

      // Column width estimation
      private const double ColumnWidthPerCharInFeet = 0.00725;
      /// <summary>
      /// One extra character width is added to the longest value, so 10 characters give 11 ×
      /// 0.00725 = 0.07975 ft.
      /// </summary>
      private const int ColumnWidthPaddingChars = 1;

      // Smallest width of a single-column table (1.375 inch in feet)
      private const double MinColumnWidthInFeet = 0.11458333333333333;
      #endregion

      #region PRIVATE HELPERS
      /// <summary>
      /// Gets display value based on display mode setting
      /// </summary>
      private static string GetDisplayValue(OptSel os, string displayMode)
      {
         Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(GetDisplayValue)}");
         // Name mode returns the name, Both joins code and name with a spaced hyphen, and any
         // other mode, Code included, returns the code.
         switch (displayMode.ToLower())
         {
            case var @case when @case == displayName.ToLower():
               return os.Name;

            case var case1 when case1 == displayBoth.ToLower():
               return $"{os.Code} - {os.Name}";

            default:
               return os.Code;
         }
      }

      /// <summary>
      /// Calculates optimal row count based on title block positions
      /// </summary>
      private static int CalculateOptimalRowCount(Autodesk.Revit.DB.Document doc, Element tableElem)
      {
         Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(CalculateOptimalRowCount)}");
         try
         {
            // The table's owner view must be a sheet; a table placed in any other view yields null
            // here and falls back to the full 69 rows.
            var ownerSheet = doc.GetElement(tableElem.OwnerViewId) as ViewSheet;
            if (ownerSheet is null)
            {
               Logger.LogWarning($"SolveTableOptions: Could not resolve owner sheet for table element {tableElem.Id} (OwnerViewId={tableElem.OwnerViewId}). Using maximum rows.");
               return MaxRowsPerColumn;
            }

            // Only title blocks placed on the same sheet as the table are collected.
            var titleBlockCollector = new FilteredElementCollector(doc, ownerSheet.Id);
            titleBlockCollector.OfCategory(BuiltInCategory.OST_TitleBlocks);
            titleBlockCollector.OfClass(typeof(FamilyInstance));
            if (!titleBlockCollector.Any())
            {
               Logger.LogWarning($"SolveTableOptions: No title block found on sheet {ownerSheet.Name}. Using maximum rows.");
               return MaxRowsPerColumn;
            }

            // When a sheet has several title blocks, the first one the collector returns is
            // measured.
            var titleBlock = (FamilyInstance)titleBlockCollector.First();
            // Both bounding boxes are taken in the sheet view so their Y values share one
            // coordinate system.
            var titleBlockBox = titleBlock.get_BoundingBox(ownerSheet);
            if (titleBlockBox is null)
            {
               Logger.LogWarning("SolveTableOptions: Could not get bounding box for title block. Using maximum rows.");
               return MaxRowsPerColumn;
            }

            var tableBox = tableElem.get_BoundingBox(ownerSheet);
            if (tableBox is null)
            {
               Logger.LogWarning($"SolveTableOptions: Could not get bounding box for table element {tableElem.Id}. Using maximum rows.");
               return MaxRowsPerColumn;
            }

            // Example: table top at 1.0 ft and title block bottom at 0.5 ft give 0.5 + 0.0833 =
            // 0.5833, leaving 0.4167 ft, and 0.4167 / 0.020833 floors to 20 rows.
            double tableTopY = tableBox.Max.Y;
            double titleBlockBottomY = titleBlockBox.Min.Y;
            double titleBlockBottomWithMargin = titleBlockBottomY + TitleBlockMarginInFeet;
            double availableHeight = tableTopY - titleBlockBottomWithMargin;

            Logger.LogInfo($"SolveTableOptions: Table top Y = {tableTopY}, Title block bottom Y = {titleBlockBottomY}, Title block bottom with margin = {titleBlockBottomWithMargin}, Available height = {availableHeight}");

            var calculatedRows = (int)Math.Floor(availableHeight / RowHeightInFeet);
            // Clamped to 1..69, so a table at or below the margin still gets one row and a tall
            // sheet never exceeds the family grid.
            var result = Math.Max(1, Math.Min(calculatedRows, MaxRowsPerColumn));

            Logger.LogInfo($"SolveTableOptions: Calculated available rows = {result} (available height: {availableHeight} feet, row height: {RowHeightInFeet} feet)");

            return result;
         }
         catch (Exception ex)
         {
            // Any exception from the Revit calls falls back to the full row count instead of
            // failing the table.
            Logger.LogWarning($"SolveTableOptions: Error calculating optimal row count: {ex.Message}. Using maximum rows.");
            return MaxRowsPerColumn;
         }
      }

      /// <summary>
      /// Validates element type and gets parameter targets
      /// </summary>
      private static Autodesk.Revit.DB.Element ValidateAndGetParameterTargets(Autodesk.Revit.DB.Element tableElem)
      {
         Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(ValidateAndGetParameterTargets)}");
         // The same element is returned when it is a FamilyInstance; the null result makes
         // ProcessTable count a failure.
         if (!(tableElem is FamilyInstance))
         {
            Logger.LogInfo($"SolveTableOptions: Element {tableElem.Id} is not a FamilyInstance. Skipping.");
            return null;
         }

         return tableElem;
      }

      /// <summary>
      /// Determines the display mode (content type) of the table
      /// </summary>
      private static string GetContentType(Autodesk.Revit.DB.Element tableElem)
      {
         Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(GetContentType)}");
         var contentType = displayCode;
         try
         {
            var showBothParam = tableElem.LookupParameter(ParamShowBoth);
            var showCodeParam = tableElem.LookupParameter(ParamShowCode);
            var showNameParam = tableElem.LookupParameter(ParamShowName);
            // Checked in priority order; with no flag set to 1, or when reading throws, Code is
            // used.
            if (showBothParam is not null && showBothParam.AsInteger() == 1)
               contentType = displayBoth;
            else if (showNameParam is not null && showNameParam.AsInteger() == 1)
               contentType = displayName;
            else if (showCodeParam is not null && showCodeParam.AsInteger() == 1)
               contentType = displayCode;
         }
         catch (Exception ex)
         {
            Logger.LogWarning($"{nameof(SelectedOptionsListTools)}.{nameof(GetContentType)}: Error reading display mode parameters: {ex.Message}");
            contentType = displayCode;
         }

         Logger.LogInfo($"{nameof(SelectedOptionsListTools)}.{nameof(GetContentType)}: Content Type = '{contentType}' for element {tableElem.Id}");
         return contentType;
      }

      /// <summary>
      /// Calculates rows needed based on available space and selection count
      /// </summary>
      private static int CalculateRowsPerColumn(int availableRowsFromSpace, int selectionsCount)
      {
         // Example: 20 rows of space and 7 options give 7 rows, so short lists make short tables;
         // the result is at least 1 because ProcessTable skips empty lists and the space value is
         // at least 1.
         Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(CalculateRowsPerColumn)}");
         // NO MINIMUM - use only what's needed (selections count can be less than available space)
         return Math.Min(availableRowsFromSpace, selectionsCount);
      }

      /// <summary>
      /// Calculates columns needed based on display mode and selection count
      /// </summary>
      private static int CalculateColumnsNeeded(string displayMode, int selectionsCount, int rowsPerColumn, int maxColumns)
      {
         Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(CalculateColumnsNeeded)}");
         int columnsNeeded;
         int maxColumnsAllowed = maxColumns;

         if (displayMode.ToLower() == displayBoth.ToLower())
         {
            // Both mode puts a code column and a name column side by side, so the cap is rounded
            // down to an even count: 13 becomes 12, or six pairs.
            maxColumnsAllowed = maxColumns - maxColumns % 2; // Ensure even number
            columnsNeeded = 2; // At least one Code/Name pair

            if (selectionsCount > rowsPerColumn)
            {
               int overflow = selectionsCount - rowsPerColumn;
               // Example with 20 rows and 45 options: overflow 25 needs ceil(25 / 20) = 2 more
               // pairs, so 2 + 4 = 6 columns.
               int additionalPairs = (int)Math.Ceiling((double)overflow / rowsPerColumn);
               columnsNeeded += additionalPairs * 2;
               Logger.LogInfo($"SolveTableOptions: Both mode overflow: {overflow} selections need {additionalPairs} additional column pairs");
            }
         }
         else
         {
            columnsNeeded = 1; // At least one column
            if (selectionsCount > rowsPerColumn)
            {
               // Example with 20 rows and 45 options: 1 + ceil(25 / 20) = 3 columns; with 69 rows
               // and 900 options this gives 14, which the cap below cuts to 13.
               var additionalColumns = (int)Math.Ceiling((double)(selectionsCount - rowsPerColumn) / rowsPerColumn);
               columnsNeeded += additionalColumns;
               Logger.LogInfo($"SolveTableOptions: Code/Name mode overflow: {selectionsCount - rowsPerColumn} selections need {additionalColumns} additional columns");
            }
         }

         // This cap is what limits how many options can appear; CalculateMaxSelectionsToFill
         // derives the fill stop from the capped count.
         return Math.Min(columnsNeeded, maxColumnsAllowed);
      }

      /// <summary>
      /// Updates Number Of Rows parameter
      /// </summary>
      private static void UpdateNumberOfRowsParameter(Autodesk.Revit.DB.Element paramTarget, int rowsPerColumn, Autodesk.Revit.DB.Element tableElem)
      {
         Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(UpdateNumberOfRowsParameter)}");
         var numberOfRowsParam = paramTarget.LookupParameter(ParamNumberOfRows);
         // A missing or read-only parameter is logged and skipped rather than failing the table,
         // so filling still goes ahead.
         if (numberOfRowsParam is not null && !numberOfRowsParam.IsReadOnly)
         {
            try
            {
               numberOfRowsParam.Set(rowsPerColumn);
               Logger.LogInfo($"SolveTableOptions: Set '{ParamNumberOfRows}' = {rowsPerColumn} on element {tableElem.Id}");
            }
            catch (Exception ex)
            {
               Logger.LogWarning($"SolveTableOptions: Could not set '{ParamNumberOfRows}' parameter: {ex.Message}");
            }
         }
         else
         {
            Logger.LogInfo($"SolveTableOptions: '{ParamNumberOfRows}' parameter not found or is read-only on element {tableElem.Id}");
         }
      }

      /// <summary>
      /// Updates Number Of Columns parameter
      /// </summary>
      private static void UpdateNumberOfColumnsParameter(Autodesk.Revit.DB.Element paramTarget, int columnsNeeded, Autodesk.Revit.DB.Element tableElem)
      {
         Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(UpdateNumberOfColumnsParameter)}");
         var numberOfColumnsParam = paramTarget.LookupParameter(ParamNumberOfColumns);
         // A failing Set is caught here too, so the grid can still be cleared and filled
         // afterwards.
         if (numberOfColumnsParam is not null && !numberOfColumnsParam.IsReadOnly)
         {
            try
            {
               numberOfColumnsParam.Set(columnsNeeded);
               Logger.LogInfo($"SolveTableOptions: Successfully set '{ParamNumberOfColumns}' = {columnsNeeded} on element {tableElem.Id}");
            }
            catch (Exception ex)
            {
               Logger.LogWarning($"SolveTableOptions: Could not set '{ParamNumberOfColumns}' on element {tableElem.Id}: {ex.Message}");
            }
         }
         else
         {
            Logger.LogInfo($"SolveTableOptions: '{ParamNumberOfColumns}' parameter not found or is read-only on element {tableElem.Id}");
         }
      }

      /// <summary>
      /// Calculates the longest string length in the selections based on display mode
      /// </summary>
      private static int CalculateLongestStringLength(List<OptSel> realOptSels, string displayMode)
      {
         Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(CalculateLongestStringLength)}");
         int longestStringLength = 0;
         // Both mode takes the longer of code and name, since both kinds of column share the one
         // width parameter; an empty list yields 0.
         foreach (var os in realOptSels)
         {
            switch (displayMode.ToLower())
            {
               case var @case when @case == displayBoth.ToLower():
                  {
                     longestStringLength = Math.Max(longestStringLength, os.Code.Length);
                     longestStringLength = Math.Max(longestStringLength, os.Name.Length);
                     break;
                  }

               case var case1 when case1 == displayName.ToLower():
                  longestStringLength = Math.Max(longestStringLength, os.Name.Length);
                  break;

               default:
                  longestStringLength = Math.Max(longestStringLength, os.Code.Length);
                  break;
            }
         }
         return longestStringLength;
      }

      /// <summary>
      /// Updates ColumnWidth parameter based on longest string length
      /// </summary>
      private static void UpdateColumnWidthParameter(Autodesk.Revit.DB.Element paramTarget, int longestLength, int columnsNeeded, Autodesk.Revit.DB.Element tableElem)
      {
         Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(UpdateColumnWidthParameter)}");
         Logger.LogInfo($"SolveTableOptions: Looking for parameter '{ParamColumnWidth}' on element {tableElem.Id}");

         var columnWidthParam = paramTarget.LookupParameter(ParamColumnWidth);
         if (columnWidthParam is not null)
         {
            Logger.LogInfo($"SolveTableOptions: Found parameter '{ParamColumnWidth}', IsReadOnly = {columnWidthParam.IsReadOnly}");

            if (!columnWidthParam.IsReadOnly)
            {
               try
               {
                  // Single-column tables never shrink below the minimum column width
                  double columnWidthEstimateInFeet = (longestLength + ColumnWidthPaddingChars) * ColumnWidthPerCharInFeet;
                  // Example: a 10-character longest value gives (10 + 1) × 0.00725 = 0.07975 ft; a
                  // single-column table is raised to 0.1146 ft, while a multi-column table keeps
                  // the estimate.
                  double columnWidthInFeet = columnsNeeded <= 1 ? Math.Max(MinColumnWidthInFeet, columnWidthEstimateInFeet) : columnWidthEstimateInFeet;
                  // The value is in feet, Revit's internal length unit, so no unit conversion is
                  // applied.
                  columnWidthParam.Set(columnWidthInFeet);
                  Logger.LogInfo($"SolveTableOptions: Set 'Column Width' = {columnWidthInFeet} ft (estimate {columnWidthEstimateInFeet} ft from {longestLength} chars, columns {columnsNeeded}, floor {(columnsNeeded <= 1 ? MinColumnWidthInFeet : 0d)} ft) on element {tableElem.Id}");
               }
               catch (Exception ex)
               {
                  Logger.LogWarning($"SolveTableOptions: Could not set 'Column Width' on element {tableElem.Id}: {ex.Message}");
               }
            }
            else
            {
               Logger.LogInfo($"SolveTableOptions: 'Column Width' parameter is read-only on element {tableElem.Id}. Skipping.");
            }
         }
         else
         {
            Logger.LogInfo($"SolveTableOptions: 'Column Width' parameter not found on element {tableElem.Id}. Skipping.");
         }
      }

      /// <summary>
      /// Calculates maximum selections that can fit in the table
      /// </summary>
      private static int CalculateMaxSelectionsToFill(string displayMode, int rowsPerColumn, int columnsNeeded)
      {
         Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(CalculateMaxSelectionsToFill)}");
         // Both mode holds one option per row of each pair, so integer division counts pairs: 20
         // rows and 6 columns fit 20 × 3 = 60 options, while other modes fit rows × columns.
         return displayMode.ToLower() == displayBoth.ToLower() ? rowsPerColumn * (columnsNeeded / 2) : rowsPerColumn * columnsNeeded;
      }

      /// <summary>
      /// Clears all table cell parameters of the full grid
      /// </summary>
      private static void ClearAllTableParameters(Autodesk.Revit.DB.Element paramTarget, int maxColumns, int maxRowsPerColumn)
      {
         Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(ClearAllTableParameters)}");
         // The full 13 × 69 grid is blanked whatever the new size, so values left from an earlier,
         // larger fill do not linger; this must run before the fill.
         for (int i = 1; i <= maxColumns; i++)
         {
            for (int j = 1; j <= maxRowsPerColumn; j++)
            {
               // Rows are zero-padded to three digits, for example Col3Row007, to match the
               // family's cell parameter names.
               string paramName = $"Col{i}Row{j.ToString("D3")}";

               var param = paramTarget.LookupParameter(paramName);
               // Only writable text parameters are blanked; a matching name with another storage
               // type is left alone.
               if (param is not null && !param.IsReadOnly && param.StorageType == StorageType.String)
                  param.Set("");
            }
         }
      }

      /// <summary>
      /// Fills parameters for "Both" display mode
      /// </summary>
      private static int FillTableParametersBothMode(Autodesk.Revit.DB.Element paramTarget, List<OptSel> realOptSels, int rowsPerColumn, int maxSelectionsToFill)
      {
         Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(FillTableParametersBothMode)}");
         int pairsUsed = 0;
         int selectionsToUse = 0;

         foreach (var os in realOptSels)
         {
            // Stopping at the capacity drops options that would fall past the last allowed column
            // pair.
            if (selectionsToUse >= maxSelectionsToFill)
               break;

            // Options run down a pair before moving right. Example with 20 rows: option index 25
            // is pair 1, row 6, so its code goes to Col3Row006 and its name to Col4Row006.
            int pairIndex = selectionsToUse / rowsPerColumn;
            int columnPairRow = (selectionsToUse % rowsPerColumn) + 1;
            int codeCol = pairIndex * 2 + 1;
            int nameCol = pairIndex * 2 + 2;

            var codeParam = paramTarget.LookupParameter($"Col{codeCol}Row{columnPairRow.ToString("D3")}");
            if (codeParam is not null && !codeParam.IsReadOnly && codeParam.StorageType == StorageType.String)
            {
               codeParam.Set(os.Code);
               // The return value counts code cells written; whether the name cell was written
               // does not affect it.
               pairsUsed++;
            }

            var nameParam = paramTarget.LookupParameter($"Col{nameCol}Row{columnPairRow.ToString("D3")}");
            if (nameParam is not null && !nameParam.IsReadOnly && nameParam.StorageType == StorageType.String)
               nameParam.Set(os.Name);

            // The index advances even when a cell cannot be written, so later options keep their
            // positions instead of shifting up.
            selectionsToUse++;
         }

         return pairsUsed;
      }

      /// <summary>
      /// Fills parameters for Code or Name display mode
      /// </summary>
      private static int FillTableParametersCodeNameMode(Autodesk.Revit.DB.Element paramTarget, List<OptSel> realOptSels, string displayMode, int rowsPerColumn, int maxSelectionsToFill, Autodesk.Revit.DB.Element tableElem)
      {
         Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(FillTableParametersCodeNameMode)}");
         int totalFilled = 0;
         int selectionsToUse = 0;

         foreach (var os in realOptSels)
         {
            if (selectionsToUse >= maxSelectionsToFill)
               break;

            // Example with 20 rows: option index 25 is column 2, row 6, written to Col2Row006.
            int columnIndex = (selectionsToUse / rowsPerColumn) + 1; // 1-based column: Col1–Col13
            int columnRow = (selectionsToUse % rowsPerColumn) + 1;

            string paramName = $"Col{columnIndex}Row{columnRow.ToString("D3")}";
            var cellParam = paramTarget.LookupParameter(paramName);
            if (cellParam is not null && !cellParam.IsReadOnly && cellParam.StorageType == StorageType.String)
            {
               // Any mode other than Name writes the code here, because Both mode is routed to the
               // paired fill method.
               string displayValue = displayMode.ToLower() == displayName.ToLower() ? os.Name : os.Code;
               cellParam.Set(displayValue);
               totalFilled++;
            }
            else
            {
               Logger.LogInfo($"SolveTableOptions: Parameter '{paramName}' not found or not writable on element {tableElem.Id}.");
            }

            // As in Both mode, an unwritable cell leaves a gap rather than shifting later options.
            selectionsToUse++;
         }

         // Only successful writes are counted, so missing cells show up in LogFillResult as
         // options not shown.
         return totalFilled;
      }

      /// <summary>
      /// Checks if the table instance is marked as master data (MasterData parameter = 1)
      /// </summary>
      private static bool IsMasterTable(Autodesk.Revit.DB.Element tableElem)
      {
         Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(IsMasterTable)}");
         try
         {
            var masterDataParam = tableElem.LookupParameter(ParamMasterData);
            // A missing parameter, any value other than 1, or a read error all make the instance
            // an ordinary selection table.
            bool isMaster = masterDataParam is not null && masterDataParam.AsInteger() == 1;
            Logger.LogInfo($"SolveTableOptions: MasterData = {isMaster} for element {tableElem.Id}");
            return isMaster;
         }
         catch (Exception ex)
         {
            Logger.LogWarning($"{nameof(SelectedOptionsListTools)}.{nameof(IsMasterTable)}: Error reading '{ParamMasterData}' parameter: {ex.Message}");
            return false;
         }
      }

      /// <summary>
      /// Filters out pseudo-options (ALWAYS and MIRROR)
      /// </summary>
      private static List<OptSel> FilterRealOptSels(List<OptSel> optSels)
      {
         Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(FilterRealOptSels)}");
         // A null list is treated as empty so the caller can compare counts without null checks.
         if (optSels is null)
            return new List<OptSel>();

         // Codes match ignoring case; options with no option group are also removed, which
         // OrderOptSelsByGroup relies on when it reads the group's sort value.
         var excludeCodes = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { PseudoCodeAlways, PseudoCodeMirror };
         return optSels
            .Where(os => !excludeCodes.Contains(os.Code) && os.OptGroup is not null)
            .ToList();
      }

      private static double NumericSortKey(string value)
      {
         Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(NumericSortKey)}");
         // NumberStyles.Any with the invariant culture accepts signs, thousands separators and a
         // dot decimal point; text that does not parse, null included, maps to double.MaxValue so
         // it sorts after every number.
         if (double.TryParse(value, NumberStyles.Any, CultureInfo.InvariantCulture, out var parsed))
            return parsed;

         return double.MaxValue;
      }

      /// <summary>
      /// Orders options by group (sort value, then code), then each group's
      /// options by number, then code. Non-numeric sort values come last.
      /// </summary>
      private static List<OptSel> OrderOptSelsByGroup(List<OptSel> optSels)
      {
         Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(OrderOptSelsByGroup)}");
         // Example: group sort values 2, 10 and A order as 2, 10, A because the keys are numeric,
         // not textual; ties fall back to group code, option number, then option code, with null
         // codes treated as empty.
         return optSels
            .OrderBy(os => NumericSortKey(os.OptGroup.Sort))
            .ThenBy(os => os.OptGroup.Code ?? string.Empty, StringComparer.OrdinalIgnoreCase)
            .ThenBy(os => NumericSortKey(os.Number))
            .ThenBy(os => os.Code ?? string.Empty, StringComparer.OrdinalIgnoreCase)
            .ToList();
      }
      #endregion

      #region RESULT ENUM
      /// <summary>
      /// Skipped marks a table with no options to show; the summary counts it as neither success
      /// nor failure.
      /// </summary>
      private enum TableProcessResult
      {
         Success,
         Failure,
         Skipped
      }
      #endregion

      #region MAIN APPLICATION FUNCTIONS
      /// <summary>
      /// Solves table options and populates Revit tables with selected options
      /// </summary>
      /// <param name="doc">The Revit document</param>
      /// <param name="optSels">The user-selected options</param>
      /// <param name="allOptSels">The complete option list, used by the master table instances</param>
      public static void SolveTableOptions(Autodesk.Revit.DB.Document doc, List<OptSel> optSels, List<OptSel> allOptSels)
      {
         Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(SolveTableOptions)}");
         try
         {
            // STEP 1: Find all table instances
            var selectedListInstances = FindTableInstances(doc);
            // With no tables in the document the run ends here and is only logged, with no message
            // to the user.
            if (selectedListInstances.Count == 0)
            {
               Logger.LogInfo("SolveTableOptions: No GarbeRen Table instances found.");
               return;
            }

            // STEP 2: Filter and validate options lists
            var realOptSels = FilterRealOptSels(optSels);
            // Only the full list is ordered; the user's selections keep the order they were passed
            // in.
            var realMasterOptSels = OrderOptSelsByGroup(FilterRealOptSels(allOptSels));

            // A user message is raised only when both lists are empty; if one list has options,
            // tables needing the other are skipped one by one.
            if (realOptSels.Count == 0 && realMasterOptSels.Count == 0)
            {
               Logger.LogInfo("SolveTableOptions: No valid options to populate tables.");
               AddFailureMessage("", "GarbeRen Table - No Valid Selections. No valid selections found to populate the table.");
               return;
            }

            // STEP 3 & 4: Process each table instance with error tracking
            int successCount = 0;
            int failureCount = 0;
            foreach (var tableElem in selectedListInstances)
            {
               // ProcessTable catches its own exceptions, so one broken table does not stop the
               // others from being filled.
               var result = ProcessTable(doc, tableElem, realOptSels, realMasterOptSels);
               switch (result)
               {
                  case TableProcessResult.Success:
                     successCount++;
                     break;
                  case TableProcessResult.Failure:
                     failureCount++;
                     break;
               }
            }

            // STEP 5: Report results with enhanced details
            ReportSolveSummary(successCount, failureCount);
         }
         catch (Exception ex)
         {
            // This handler covers errors outside per-table processing, such as collecting the
            // table instances.
            AddFailureMessage(ex.StackTrace, $"Error updating GarbeRen tables : {ex.Message}");
            Logger.LogWarning(ex);
         }
      }

      /// <summary>
      /// Processes a single table instance and returns the result
      /// </summary>
      private static TableProcessResult ProcessTable(Autodesk.Revit.DB.Document doc, Autodesk.Revit.DB.Element tableElem, List<OptSel> selectedOptSels, List<OptSel> masterOptSels)
      {
         Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(ProcessTable)}");
         try
         {
            // Step 1: Validate element type and get targets
            var paramTarget = ValidateAndGetParameterTargets(tableElem);
            if (paramTarget is null)
            {
               Logger.LogInfo($"SolveTableOptions: Failed to validate parameter targets for element {tableElem.Id}");
               return TableProcessResult.Failure;
            }

            // A MasterData=1 instance shows the full option list; every other
            // instance shows the user's selections.
            bool isMaster = IsMasterTable(tableElem);
            var tableOptSels = isMaster ? masterOptSels : selectedOptSels;
            // An empty list skips the table without touching its parameters, so it keeps whatever
            // it showed before.
            if (tableOptSels.Count == 0)
            {
               Logger.LogInfo($"SolveTableOptions: No {(isMaster ? "available options" : "selections")} to populate element {tableElem.Id}. Skipping.");
               return TableProcessResult.Skipped;
            }

            // Step 2: Determine content type (display mode)
            var displayMode = GetContentType(tableElem);

            // Step 3: Calculate rows
            int rowsPerColumn = isMaster ? MaxRowsPerColumn : CalculateOptimalRowCount(doc, tableElem);
            // Master tables skip the sheet measurement and start from all 69 rows; either way the
            // count is then trimmed to the number of options.
            rowsPerColumn = CalculateRowsPerColumn(rowsPerColumn, tableOptSels.Count);
            // Sizes are written before the grid is cleared and filled, and a failed size write is
            // only logged, so the fill still runs.
            UpdateNumberOfRowsParameter(paramTarget, rowsPerColumn, tableElem);

            // Step 4: Calculate columns
            int columnsNeeded = CalculateColumnsNeeded(displayMode, tableOptSels.Count, rowsPerColumn, MaxColumns);
            UpdateNumberOfColumnsParameter(paramTarget, columnsNeeded, tableElem);

            // Step 5: Calculate column width
            int longestStringLength = CalculateLongestStringLength(tableOptSels, displayMode);
            // Width follows the longest value in the whole list, even those that will not fit the
            // capped grid.
            UpdateColumnWidthParameter(paramTarget, longestStringLength, columnsNeeded, tableElem);

            // Step 6: Calculate max selections to fill
            int maxSelectionsToFill = CalculateMaxSelectionsToFill(displayMode, rowsPerColumn, columnsNeeded);

            // Step 7: Clear all parameters
            ClearAllTableParameters(paramTarget, MaxColumns, MaxRowsPerColumn);

            // Step 8: Fill table with parameter values, counting successful writes
            int totalFilled = FillTable(paramTarget, tableOptSels, displayMode, rowsPerColumn, maxSelectionsToFill, tableElem);

            // Log and warn if not all options fit the table's capacity
            LogFillResult(tableElem, totalFilled, tableOptSels.Count, rowsPerColumn, columnsNeeded);

            return TableProcessResult.Success;
         }
         catch (Exception ex)
         {
            AddFailureMessage(ex.StackTrace, $"Error processing table element for Element with Id =  {tableElem.Id} : {ex.Message}");
            Logger.LogWarning(ex);
            return TableProcessResult.Failure;
         }
      }

      /// <summary>
      /// Reports results of table solving operation with detailed information
      /// </summary>
      private static void ReportSolveSummary(int successCount, int failureCount)
      {
         Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(ReportSolveSummary)}");
         // When both counts are zero, as when every table was skipped, nothing is reported.
         if (failureCount == 0 && successCount > 0)
         {
            Logger.LogInfo($"SolveTableOptions: Successfully processed {successCount} table(s).");
         }
         else if (successCount > 0)
         {
            // Partial success - show to user
            AddFailureMessage("", "GarbeRen Table - Partial Success" +
                       $"Successfully updated {successCount} table(s), but {failureCount} failed." + "\r\n" + "\r\n" +
               "Check the output log for details. Ensure all tables have the required parameters.");

            // Partial and complete failures reach the user through AddFailureMessage, while full
            // success is only logged.
            Logger.LogInfo($"SolveTableOptions: Processed with errors - Success: {successCount}, Failed: {failureCount}");
         }
         else if (failureCount > 0)
         {
            // Complete failure - show to user
            AddFailureMessage("", $"Failed to update {failureCount} table(s)." + "\r\n" + "\r\n" +
               "Check the output log for details. Ensure tables have the required parameters and are properly configured.");

            Logger.LogInfo($"SolveTableOptions: All table updates failed - Count: {failureCount}");
         }
      }

      /// <summary>
      /// Finds all family instances matching the table family name
      /// </summary>
      private static List<Autodesk.Revit.DB.Element> FindTableInstances(Autodesk.Revit.DB.Document doc)
      {
         Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(FindTableInstances)}");
         var collector = new FilteredElementCollector(doc);
         collector.WhereElementIsNotElementType();
         // Element types are excluded so only placed instances are returned; the family name must
         // match exactly, case included.
         collector.OfClass(typeof(FamilyInstance));

         return collector
            .Select(elem => new { elem, fi = (FamilyInstance)elem })
            .Where(a => a.fi.Symbol.FamilyName == FamilyNameSelectedOptionsList)
            .Select(a => a.elem)
            .ToList();
      }

      /// <summary>
      /// Fills table with data based on display mode
      /// </summary>
      private static int FillTable(Autodesk.Revit.DB.Element paramTarget, List<OptSel> tableOptSels, string displayMode, int rowsPerColumn, int maxSelectionsToFill, Autodesk.Revit.DB.Element tableElem)
      {
         Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(FillTable)}");
         // Both mode needs paired columns and has its own fill routine; Code and Name modes share
         // one.
         if (displayMode.ToLower() == displayBoth.ToLower())
            return FillTableParametersBothMode(paramTarget, tableOptSels, rowsPerColumn, maxSelectionsToFill);
         else
            return FillTableParametersCodeNameMode(paramTarget, tableOptSels, displayMode, rowsPerColumn, maxSelectionsToFill, tableElem);
      }

      /// <summary>
      /// Logs diagnostic information about table filling and warns if options did not fully fit
      /// </summary>
      private static void LogFillResult(Autodesk.Revit.DB.Element tableElem, int filled, int total, int rowsPerColumn, int columnsNeeded)
      {
         Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(LogFillResult)}");
         Logger.LogInfo($"SolveTableOptions: Filled {filled} of {total} options on element {tableElem.Id}. Table size: {rowsPerColumn} rows × {columnsNeeded} columns.");
         // Fewer filled than total means the column cap cut options off or some cell parameters
         // were missing or not writable.
         if (filled < total)
            Logger.LogWarning($"SolveTableOptions: Element {tableElem.Id} holds {total} options but only {filled} fit the family's capacity ({MaxRowsPerColumn} rows × {MaxColumns} columns). {(total - filled)} were not shown.");
      }

      /// <summary>
      /// Helper method to add failure messages and show them to the user
      /// </summary>
      private static void AddFailureMessage(string stackTrace, string message)
      {
         Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(AddFailureMessage)}");
         // The null-conditional chain drops the message when ExtApp.thisApp or the member after it
         // is null; otherwise the message is added to GarbeRenFailureMessages.
         ExtApp.thisApp?.sl?.GarbeRenFailureMessages.Add(new FailureMessage(stackTrace, message));
      }
      #endregion
   }
}
