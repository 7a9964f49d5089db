using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common.Models;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using FailureMessage = GarbeRen.Common.Models.FailureMessage;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Provides tools for solving/updating GarbeRen Table instances in the Revit document.
    /// Each table's text parameters (Col{c}Row001 .. Col{c}Row069) are populated with
    /// option codes and/or names from a project configuration.
    /// </summary>
    public static class SelectedOptionsListTools
    {
        #region Constants and Enums

        private const string displayCode = "Code";
        private const string displayName = "Name";
        private const string displayBoth = "Both";

        /// <summary>
        /// Per-column row capacity of the "Selected Options List" family. Each column holds
        /// up to 69 rows (Col{c}Row001..Col{c}Row069).
        /// </summary>
        private const int MaxRowsPerColumn = 69;

        /// <summary>
        /// Number of column parameters available on the family.
        /// </summary>
        private const int MaxColumns = 13;

        private const string ParamShowBoth = "ShowBoth";
        private const string ParamShowCode = "ShowCode";
        /// <summary>
        /// Public so other code can read the same parameter names that this class writes.
        /// </summary>
        public const string ParamShowName = "ShowName";
        public const string ParamNumberOfRows = "Number Of Rows";
        public const string ParamNumberOfColumns = "Number Of Columns";
        private const string ParamColumnWidth = "ColumnWidth";
        private const string ParamMasterData = "MasterData";

        private const string FamilyNameSelectedOptionsList = "Selected Options List";

        // Pseudo-codes that are not real option numbers and must be excluded from the
        // project options before populating/sorting the table.
        private const string PseudoCodeAlways = "ALWAYS";
        private const string PseudoCodeMirror = "MIRROR";

        // Height of one table row and the margin kept above the title block's bottom edge, in feet.
        private const double RowHeightInFeet = 0.020833;
        private const double TitleBlockMarginInFeet = 0.08333333;

        // Column width is estimated as longest string length plus one padding character,
        // with a floor for single-column tables so short codes still get a usable width.
        private const double ColumnWidthPerCharInFeet = 0.00725;
        private const int ColumnWidthPaddingChars = 1;
        private const double MinColumnWidthInFeet = 0.11458333333333333;

        #endregion

        #region Private Helper Methods

        /// <summary>
        /// Gets the display value for an OptSel based on the specified display mode.
        /// </summary>
        /// <param name="os">The OptSel object</param>
        /// <param name="displayMode">The display mode: "Code", "Name", or "Both"</param>
        /// <returns>The display value</returns>
        private static string GetDisplayValue(OptSel os, string displayMode)
        {
            Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(GetDisplayValue)}");

            // Matching is case-insensitive. Any mode that is not Name or Both falls back to Code.
            string lowerMode = displayMode.ToLower();

            if (lowerMode == displayName.ToLower())
                return os.Name;

            else if (lowerMode == displayBoth.ToLower())
                return $"{os.Code} - {os.Name}";

            else
                return os.Code; // default to code
        }

        /// <summary>
        /// Calculates the optimal row count by finding the first title block on the owning sheet.
        /// Returns the max (69/column) if title block cannot be found.
        /// </summary>
        /// <param name="doc">The Revit document</param>
        /// <param name="tableElem">The table element containing the OwnerViewId</param>
        /// <returns>Optimal number of rows that fit on the sheet</returns>
        private static int CalculateOptimalRowCount(Document doc, Element tableElem)
        {
            Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(CalculateOptimalRowCount)}");

            try
            {
                // Find the sheet that owns this table element
                ViewSheet? ownerSheet = doc.GetElement(tableElem.OwnerViewId) as ViewSheet;
                if (ownerSheet is null)
                {
                    Logger.LogWarning($"SolveTableOptions: Could not resolve owner sheet for table element {tableElem.Id} (OwnerViewId={tableElem.OwnerViewId}). Using maximum rows.");
                    return MaxRowsPerColumn;
                }

                // Find title block on the owner sheet only
                FilteredElementCollector titleBlockCollector = new FilteredElementCollector(doc, ownerSheet.Id);
                titleBlockCollector.OfCategory(BuiltInCategory.OST_TitleBlocks);
                titleBlockCollector.OfClass(typeof(FamilyInstance));

                if (!titleBlockCollector.Any())
                {
                    Logger.LogWarning($"SolveTableOptions: No title block found on sheet {ownerSheet.Name}. Using maximum rows.");
                    return MaxRowsPerColumn;
                }

                // Get the first title block found on this sheet
                FamilyInstance titleBlock = (FamilyInstance)titleBlockCollector.First();

                // Get the bounding box of the title block
                BoundingBoxXYZ titleBlockBbox = titleBlock.get_BoundingBox(ownerSheet);
                if (titleBlockBbox is null)
                {
                    Logger.LogWarning("SolveTableOptions: Could not get bounding box for title block. Using maximum rows.");
                    return MaxRowsPerColumn;
                }

                // Get the bounding box of the table element
                BoundingBoxXYZ tableElemBbox = tableElem.get_BoundingBox(ownerSheet);
                if (tableElemBbox is null)
                {
                    Logger.LogWarning($"SolveTableOptions: Could not get bounding box for table element {tableElem.Id}. Using maximum rows.");
                    return MaxRowsPerColumn;
                }

                // Calculate the distance from table element's top to title block's bottom
                double tableElemTopY = tableElemBbox.Max.Y;
                // Row capacity is measured from the table's top edge down to the title block's
                // lowest edge plus a margin. If the table sits below that line, the height is
                // negative and the clamp below brings the row count up to 1.
                double titleBlockBottomY = titleBlockBbox.Min.Y;
                double titleBlockBottomWithMargin = titleBlockBottomY + TitleBlockMarginInFeet;
                double availableHeight = tableElemTopY - titleBlockBottomWithMargin;

                Logger.LogInfo($"SolveTableOptions: Table top Y = {tableElemTopY}, Title block bottom Y = {titleBlockBottomY}, Title block bottom with margin = {titleBlockBottomWithMargin}, Available height = {availableHeight}");

                // Calculate available rows based on available height
                int availableRows = (int)Math.Floor(availableHeight / RowHeightInFeet);

                // Clamp within valid range
                availableRows = Math.Max(1, Math.Min(availableRows, MaxRowsPerColumn));

                Logger.LogInfo($"SolveTableOptions: Calculated available rows = {availableRows} (available height: {availableHeight} feet, row height: {RowHeightInFeet} feet)");

                return availableRows;
            }
            catch (Exception ex)
            {
                // Any failure here falls back to the family's full row capacity rather than
                // failing the table.
                Logger.LogWarning($"SolveTableOptions: Error calculating optimal row count: {ex.Message}. Using maximum rows.");
                return MaxRowsPerColumn;
            }
        }

        /// <summary>
        /// Validates the table element and determines which element to use for parameter storage.
        /// </summary>
        /// <param name="tableElem">The table element to check</param>
        /// <param name="paramTarget">Output: The element to use for parameter setting</param>
        /// <returns>True if validation passes and parameters can be set, false otherwise</returns>
        private static bool ValidateAndGetParameterTargets(Element tableElem, out Element paramTarget)
        {
            Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(ValidateAndGetParameterTargets)}");

            paramTarget = tableElem;

            // Check if the element is a Family Instance
            if (tableElem is not FamilyInstance)
            {
                Logger.LogInfo($"SolveTableOptions: Element {tableElem.Id} is not a FamilyInstance. Skipping.");
                return false;
            }

            return true;
        }

        /// <summary>
        /// Gets the display mode from the table element's parameters.
        /// </summary>
        /// <param name="tableElem">The table element</param>
        /// <returns>The display mode: "Code", "Name", or "Both"</returns>
        private static string GetContentType(Element tableElem)
        {
            Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(GetContentType)}");

            string displayMode = displayCode; // default
            try
            {
                // Read "ShowBoth" parameter (takes precedence)
                Parameter showBothParam = tableElem.LookupParameter(ParamShowBoth);
                Parameter showCodeParam = tableElem.LookupParameter(ParamShowCode);
                Parameter showNameParam = tableElem.LookupParameter(ParamShowName);

                if (showBothParam is not null && showBothParam.AsInteger() == 1)
                {
                    displayMode = displayBoth;
                }
                else if (showNameParam is not null && showNameParam.AsInteger() == 1)
                {
                    displayMode = displayName;
                }
                else if (showCodeParam is not null && showCodeParam.AsInteger() == 1)
                {
                    displayMode = displayCode;
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning($"{nameof(SelectedOptionsListTools)}.{nameof(GetContentType)}: Error reading display mode parameters: {ex.Message}");
                displayMode = displayCode;
            }

            Logger.LogInfo($"{nameof(SelectedOptionsListTools)}.{nameof(GetContentType)}: Content Type = '{displayMode}' for element {tableElem.Id}");
            return displayMode;
        }

        /// <summary>
        /// Calculates the number of rows available per column for this table.
        /// </summary>
        /// <param name="availableRowsFromSpace">Result of CalculateOptimalRowCount</param>
        /// <param name="selectionsCount">Number of selections to display</param>
        /// <returns>Rows per column</returns>
        private static int CalculateRowsPerColumn(int availableRowsFromSpace, int selectionsCount)
        {
            Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(CalculateRowsPerColumn)}");

            // Start with row count for all selections, but clamp to available space
            return Math.Min(availableRowsFromSpace, selectionsCount);
        }

        /// <summary>
        /// Calculates the number of columns needed based on display mode, count of selections, and rows per column.
        /// </summary>
        /// <param name="displayMode">The display mode (Code, Name, or Both)</param>
        /// <param name="selectionsCount">The number of selections</param>
        /// <param name="rowsPerColumn">Number of rows available per column</param>
        /// <param name="maxColumns">Maximum columns</param>
        /// <returns>The calculated number of columns needed</returns>
        private static int CalculateColumnsNeeded(string displayMode, int selectionsCount, int rowsPerColumn, int maxColumns)
        {
            Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(CalculateColumnsNeeded)}");

            int columnsNeeded;
            // Both mode uses a code + name column pair per index, so its cap is the
            // largest even number within maxColumns.
            int effectiveMaxColumns = maxColumns;

            if (displayMode.ToLower() == displayBoth.ToLower())
            {
                // Both mode: each column index uses a code column and a name column
                effectiveMaxColumns = maxColumns - (maxColumns % 2);

                // Base 1 column pair (2 columns)
                columnsNeeded = 2;
                if (selectionsCount > rowsPerColumn)
                {
                    // Calculate overflow beyond the first column
                    int overflowSelections = selectionsCount - rowsPerColumn;
                    // Ceiling division counts a partly filled column as a whole one. With 150
                    // selections and 69 rows, 81 overflow selections need 2 more pairs, so 6
                    // columns in total.
                    int additionalColumnPairs = (int)Math.Ceiling((double)overflowSelections / rowsPerColumn);
                    columnsNeeded += additionalColumnPairs * 2;

                    Logger.LogInfo($"SolveTableOptions: Both mode overflow: {overflowSelections} selections need {additionalColumnPairs} additional column pairs");
                }
            }
            else
            {
                // Code or Name mode: single column per index
                columnsNeeded = 1;
                if (selectionsCount > rowsPerColumn)
                {
                    // Ceiling division counts a partly filled column as a whole one. With 150
                    // selections and 69 rows, 81 overflow selections need 2 more columns, so 3 in
                    // total.
                    int additionalColumns = (int)Math.Ceiling((double)(selectionsCount - rowsPerColumn) / rowsPerColumn);
                    columnsNeeded += additionalColumns;

                    Logger.LogInfo($"SolveTableOptions: Code/Name mode overflow: {selectionsCount - rowsPerColumn} selections need {additionalColumns} additional columns");
                }
            }

            // Clamp to max columns and ensure we don't exceed table size
            return Math.Min(columnsNeeded, effectiveMaxColumns);
        }

        /// <summary>
        /// Updates the "Number Of Rows" parameter on the target element.
        /// </summary>
        /// <param name="paramTarget">The element to set the parameter on</param>
        /// <param name="rowsPerColumn">Number of rows per column</param>
        /// <param name="tableElem">The table element for logging purposes</param>
        private static void UpdateNumberOfRowsParameter(Element paramTarget, int rowsPerColumn, Element tableElem)
        {
            Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(UpdateNumberOfRowsParameter)}");

            Parameter numberOfRowsParam = paramTarget.LookupParameter(ParamNumberOfRows);
            if (numberOfRowsParam is not null && !numberOfRowsParam.IsReadOnly)
            {
                try
                {
                    numberOfRowsParam.Set(rowsPerColumn);
                    Logger.LogInfo($"SolveTableOptions: Set 'Number Of Rows' = {rowsPerColumn} on element {tableElem.Id}");
                }
                catch (Exception ex)
                {
                    Logger.LogWarning($"SolveTableOptions: Could not set 'Number Of Rows' parameter: {ex.Message}");
                }
            }
            else
            {
                Logger.LogInfo($"SolveTableOptions: 'Number Of Rows' parameter not found or is read-only on element {tableElem.Id}");
            }
        }

        /// <summary>
        /// Updates the "Number Of Columns" parameter on the target element.
        /// </summary>
        /// <param name="paramTarget">The element to set the parameter on</param>
        /// <param name="columnsNeeded">Number of columns needed</param>
        /// <param name="tableElem">The table element for logging purposes</param>
        private static void UpdateNumberOfColumnsParameter(Element paramTarget, int columnsNeeded, Element tableElem)
        {
            Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(UpdateNumberOfColumnsParameter)}");

            Parameter numberOfColumnsParam = paramTarget.LookupParameter(ParamNumberOfColumns);
            if (numberOfColumnsParam is not null && !numberOfColumnsParam.IsReadOnly)
            {
                try
                {
                    numberOfColumnsParam.Set(columnsNeeded);
                    Logger.LogInfo($"SolveTableOptions: Successfully set 'Number Of Columns' = {columnsNeeded} on element {tableElem.Id}");
                }
                catch (Exception ex)
                {
                    Logger.LogWarning($"SolveTableOptions: Could not set 'Number Of Columns' on element {tableElem.Id}: {ex.Message}");
                }
            }
            else
            {
                Logger.LogInfo($"SolveTableOptions: 'Number Of Columns' parameter not found or is read-only on element {tableElem.Id}");
            }
        }

        /// <summary>
        /// Calculates the longest string length among the selected options for the specified content type.
        /// </summary>
        /// <param name="realOptSels">The list of OptSel objects</param>
        /// <param name="displayMode">The display mode (Code, Name, or Both)</param>
        /// <returns>The length of the longest string</returns>
        private static int CalculateLongestStringLength(List<OptSel> realOptSels, string displayMode)
        {
            Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(CalculateLongestStringLength)}");

            int longestLength = 0;

            foreach (OptSel os in realOptSels)
            {
                // In Both mode, code and name go into separate columns, so the width comes from
                // the longer of the two. The combined "Code - Name" string is never used for the
                // width.
                if (displayMode.ToLower() == displayBoth.ToLower())
                {
                    longestLength = Math.Max(longestLength, os.Code.Length);
                    longestLength = Math.Max(longestLength, os.Name.Length);
                }
                else if (displayMode.ToLower() == displayName.ToLower())
                    longestLength = Math.Max(longestLength, os.Name.Length);
                else
                    longestLength = Math.Max(longestLength, os.Code.Length);
            }

            return longestLength;
        }

        /// <summary>
        /// Updates the "ColumnWidth" parameter on the target element.
        /// </summary>
        /// <param name="paramTarget">The element to set the parameter on</param>
        /// <param name="longestLength">The length of the longest string</param>
        /// <param name="columnsNeeded">Number of columns; multi-column grids keep the tight estimate (no floor)</param>
        /// <param name="tableElem">The table element for logging purposes</param>
        private static void UpdateColumnWidthParameter(Element paramTarget, int longestLength, int columnsNeeded, Element tableElem)
        {
            Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(UpdateColumnWidthParameter)}");

            Logger.LogInfo($"SolveTableOptions: Looking for parameter '{ParamColumnWidth}' on element {tableElem.Id}");

            Parameter columnWidthParam = paramTarget.LookupParameter(ParamColumnWidth);
            if (columnWidthParam is not null)
            {
                Logger.LogInfo($"SolveTableOptions: Found parameter '{ParamColumnWidth}', IsReadOnly = {columnWidthParam.IsReadOnly}");

                if (!columnWidthParam.IsReadOnly)
                {
                    try
                    {
                        // One padding character beyond the longest string, at a floor for short
                        // codes. Multi-column grids keep the same formula without a floor.
                        double columnWidthInFeet = (longestLength + ColumnWidthPaddingChars) * ColumnWidthPerCharInFeet;

                        // The floor applies only when there is one column. A grid with several
                        // columns keeps the unraised estimate, so its total width is not inflated.
                        double valueToSet = columnsNeeded <= 1
                            ? Math.Max(MinColumnWidthInFeet, columnWidthInFeet)
                            : columnWidthInFeet;

                        columnWidthParam.Set(valueToSet);
                        Logger.LogInfo($"SolveTableOptions: Set 'Column Width' = {valueToSet} ft (estimate {columnWidthInFeet} ft from {longestLength} chars, columns {columnsNeeded}, floor {(columnsNeeded <= 1 ? MinColumnWidthInFeet : 0)} ft) on element {tableElem.Id}");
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
        /// Calculates how many selections can be filled given the display mode and grid dimensions.
        /// </summary>
        /// <param name="displayMode">The display mode (Code, Name, or Both)</param>
        /// <param name="rowsPerColumn">Number of rows per column</param>
        /// <param name="columnsNeeded">Number of columns</param>
        /// <returns>Maximum number of selections that can be filled</returns>
        private static int CalculateMaxSelectionsToFill(string displayMode, int rowsPerColumn, int columnsNeeded)
        {
            Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(CalculateMaxSelectionsToFill)}");

            if (displayMode.ToLower() == displayBoth.ToLower())
                return rowsPerColumn * (columnsNeeded / 2);
            else
                return rowsPerColumn * columnsNeeded;
        }

        /// <summary>
        /// Clears all parameters on the table element by setting them to empty strings.
        /// </summary>
        /// <param name="paramTarget">The element to clear parameters on</param>
        /// <param name="maxColumns">Maximum number of columns</param>
        /// <param name="maxRowsPerColumn">Maximum number of rows per column</param>
        private static void ClearAllTableParameters(Element paramTarget, int maxColumns, int maxRowsPerColumn)
        {
            Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(ClearAllTableParameters)}");

            for (int colNum = 1; colNum <= maxColumns; colNum++)
            {
                for (int rowNum = 1; rowNum <= maxRowsPerColumn; rowNum++)
                {
                    // D3 pads the row number to three digits to match the family's parameter
                    // names, so row 7 becomes "Col1Row007".
                    string paramName = $"Col{colNum}Row{rowNum:D3}";
                    Parameter cellParam = paramTarget.LookupParameter(paramName);
                    if (cellParam is not null && !cellParam.IsReadOnly && cellParam.StorageType == StorageType.String)
                    {
                        cellParam.Set("");
                    }
                }
            }
        }

        /// <summary>
        /// Fills table parameters for "Both" display mode (Code in one column, Name in adjacent column).
        /// </summary>
        /// <param name="paramTarget">The element to fill</param>
        /// <param name="realOptSels">The list of OptSel objects</param>
        /// <param name="rowsPerColumn">Number of rows per column</param>
        /// <param name="maxSelectionsToFill">Maximum selections to fill</param>
        /// <returns>Count of actually filled options</returns>
        private static int FillTableParametersBothMode(Element paramTarget, List<OptSel> realOptSels, int rowsPerColumn, int maxSelectionsToFill)
        {
            Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(FillTableParametersBothMode)}");

            int actuallyFilled = 0;
            int optionsFilled = 0;

            foreach (OptSel os in realOptSels)
            {
                if (optionsFilled >= maxSelectionsToFill)
                    break;

                // Map to 2D coordinates
                int columnIndex = optionsFilled / rowsPerColumn;
                // Fills down each column first, then moves to the next pair. Rows are 1-based to
                // match the Row001 parameter names. With 30 rows per column, option index 35 goes
                // to row 6 of pair 1, which is columns 3 and 4.
                int rowIndex = (optionsFilled % rowsPerColumn) + 1;
                int codeColumnNum = columnIndex * 2 + 1;
                int nameColumnNum = columnIndex * 2 + 2;

                // Set Code column
                string codeParamName = $"Col{codeColumnNum}Row{rowIndex:D3}";
                Parameter codeCellParam = paramTarget.LookupParameter(codeParamName);
                if (codeCellParam is not null && !codeCellParam.IsReadOnly && codeCellParam.StorageType == StorageType.String)
                {
                    codeCellParam.Set(os.Code);
                    // Only a written code cell counts toward the returned total. A name cell that
                    // is missing or read-only is skipped without being counted or logged.
                    actuallyFilled++;
                }

                // Set Name column
                string nameParamName = $"Col{nameColumnNum}Row{rowIndex:D3}";
                Parameter nameCellParam = paramTarget.LookupParameter(nameParamName);
                if (nameCellParam is not null && !nameCellParam.IsReadOnly && nameCellParam.StorageType == StorageType.String)
                {
                    nameCellParam.Set(os.Name);
                }

                optionsFilled++;
            }

            return actuallyFilled;
        }

        /// <summary>
        /// Fills table parameters for "Code" or "Name" display mode.
        /// </summary>
        /// <param name="paramTarget">The element to fill</param>
        /// <param name="realOptSels">The list of OptSel objects</param>
        /// <param name="displayMode">The display mode (Code or Name)</param>
        /// <param name="rowsPerColumn">Number of rows per column</param>
        /// <param name="maxSelectionsToFill">Maximum selections to fill</param>
        /// <param name="tableElem">The table element for logging purposes</param>
        /// <returns>Count of actually filled options</returns>
        private static int FillTableParametersCodeNameMode(Element paramTarget, List<OptSel> realOptSels, string displayMode, int rowsPerColumn, int maxSelectionsToFill, Element tableElem)
        {
            Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(FillTableParametersCodeNameMode)}");

            int actuallyFilled = 0;
            int optionsFilled = 0;

            foreach (OptSel os in realOptSels)
            {
                if (optionsFilled >= maxSelectionsToFill)
                    break;

                // Map to 2D coordinates
                int columnNum = (optionsFilled / rowsPerColumn) + 1;
                // Fills down each column first. With 30 rows per column, option index 35 goes to
                // Col2Row006.
                int rowNum = (optionsFilled % rowsPerColumn) + 1;

                // Get value to display
                string displayValue = displayMode.ToLower() == displayName.ToLower() ? os.Name : os.Code;

                // Set parameter
                string paramName = $"Col{columnNum}Row{rowNum:D3}";
                Parameter cellParam = paramTarget.LookupParameter(paramName);
                if (cellParam is not null && !cellParam.IsReadOnly && cellParam.StorageType == StorageType.String)
                {
                    cellParam.Set(displayValue);
                    actuallyFilled++;
                }
                else
                {
                    Logger.LogInfo($"SolveTableOptions: Parameter '{paramName}' not found or not writable on element {tableElem.Id}.");
                }

                optionsFilled++;
            }

            return actuallyFilled;
        }

        /// <summary>
        /// Checks if the table element has the MasterData parameter set to 1.
        /// </summary>
        /// <param name="tableElem">The table element to check</param>
        /// <returns>True if MasterData parameter value is 1, false otherwise</returns>
        private static bool IsMasterTable(Element tableElem)
        {
            Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(IsMasterTable)}");

            try
            {
                Parameter masterDataParam = tableElem.LookupParameter(ParamMasterData);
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
        /// Filters OptSels to only include real option numbers (excludes ALWAYS/MIRROR pseudo-options).
        /// </summary>
        /// <param name="optSels">The list of OptSel objects</param>
        /// <returns>Filtered list of OptSels</returns>
        private static List<OptSel> FilterRealOptSels(List<OptSel>? optSels)
        {
            Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(FilterRealOptSels)}");

            if (optSels is null)
                return new List<OptSel>();

            // Pseudo-codes are matched case-insensitively, so "always" and "Mirror" are also
            // excluded.
            HashSet<string> pseudoCodes = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
            {
                PseudoCodeAlways,
                PseudoCodeMirror
            };

            return optSels
                .Where(os => !pseudoCodes.Contains(os.Code) && os.OptGroup is not null)
                .ToList();
        }

        /// <summary>
        /// Parses an option number as numeric (measure) so sub-options order correctly
        /// (e.g. 500.8 after 500.7, 500.85 between 500.8 and 500.9). Values that don't
        /// parse sort last.
        /// </summary>
        private static double NumericSortKey(string value)
        {
            Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(NumericSortKey)}");

            // Parsing uses the invariant culture so "500.85" reads the same on every machine.
            // Values that fail to parse, including null, get double.MaxValue and sort after all
            // numeric values.
            return double.TryParse(value, NumberStyles.Any, CultureInfo.InvariantCulture, out double parsed)
                ? parsed
                : double.MaxValue;
        }

        /// <summary>
        /// Orders options by group Sort so an option group's options stay
        /// together, then group code, then option number, then code.
        /// </summary>
        private static List<OptSel> OrderOptSelsByGroup(List<OptSel> optSels)
        {
            Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(OrderOptSelsByGroup)}");

            // Sorting by group first keeps each option group's options together. Within a group,
            // options sort by their numeric number, then by code as a tie-breaker for equal or
            // unparsable numbers.
            return optSels
                .OrderBy(os => NumericSortKey(os.OptGroup!.Sort))
                .ThenBy(os => os.OptGroup!.Code ?? string.Empty, StringComparer.OrdinalIgnoreCase)
                .ThenBy(os => NumericSortKey(os.Number))
                .ThenBy(os => os.Code ?? string.Empty, StringComparer.OrdinalIgnoreCase)
                .ToList();
        }

        /// <summary>
        /// Solves all GarbeRen Table instances by updating their parameters with selected options.
        /// </summary>
        /// <param name="doc">The Revit document</param>
        /// <param name="optSels">The list of selected OptSel objects (used when MasterData parameter is not 1)</param>
        /// <param name="allOptSels">The complete list of available OptSel objects (used when MasterData parameter is 1)</param>
        public static void SolveTableOptions(Document doc, List<OptSel> optSels, List<OptSel> allOptSels)
        {
            Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(SolveTableOptions)}");

            try
            {
                // Find all GarbeRen Table instances
                List<Element> tableInstances = FindTableInstances(doc);
                if (tableInstances.Count == 0)
                {
                    Logger.LogInfo("SolveTableOptions: No GarbeRen Table instances found.");
                    return;
                }

                // Filter selections
                List<OptSel> realSelected = FilterRealOptSels(optSels);

                // Filter and order available options for master tables
                List<OptSel> realAvailable = OrderOptSelsByGroup(FilterRealOptSels(allOptSels));

                // Validate option counts
                if (realSelected.Count == 0 && realAvailable.Count == 0)
                {
                    Logger.LogInfo("SolveTableOptions: No valid options to populate tables.");
                    AddFailureMessage("", "GarbeRen Table - No Valid Selections. No valid selections found to populate the table.");
                    return;
                }

                int successCount = 0;
                int failureCount = 0;

                foreach (Element elem in tableInstances)
                {
                    // Each table's errors are caught inside ProcessTable, so one bad table does
                    // not stop the others from being processed.
                    switch (ProcessTable(doc, elem, realSelected, realAvailable))
                    {
                        case TableProcessResult.Success:
                            successCount++;
                            break;

                        case TableProcessResult.Failure:
                            failureCount++;
                            break;

                        default:
                            break;
                    }
                }

                // When every table was skipped, both counts are zero and no message is reported.
                ReportSolveSummary(successCount, failureCount);
            }
            catch (Exception ex)
            {
                AddFailureMessage(ex.StackTrace ?? "", $"Error updating GarbeRen tables : {ex.Message}");
                Logger.LogWarning(ex);
            }
        }

        /// <summary>
        /// Processes a single table element: updates rows, columns, column width, and fills selected options or master options.
        /// </summary>
        /// <param name="doc">The Revit document</param>
        /// <param name="tableElem">The table element to process</param>
        /// <param name="selectedOptSels">The list of selected OptSel objects (used when MasterData parameter is not 1)</param>
        /// <param name="masterOptSels">The complete list of available OptSel objects (used when MasterData parameter is 1)</param>
        private static TableProcessResult ProcessTable(Document doc, Element tableElem, List<OptSel> selectedOptSels, List<OptSel> masterOptSels)
        {
            Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(ProcessTable)}");

            try
            {
                // Validate and determine parameter targets
                Element? paramTarget = null;
                // A table element that is not a FamilyInstance counts as a failure in the summary,
                // not as a skip.
                if (!ValidateAndGetParameterTargets(tableElem, out paramTarget))
                {
                    Logger.LogInfo($"SolveTableOptions: Failed to validate parameter targets for element {tableElem.Id}");
                    return TableProcessResult.Failure;
                }

                // Check if this is a MasterData table
                bool isMasterTable = IsMasterTable(tableElem);

                // Select appropriate option list based on MasterData parameter
                List<OptSel> tableOptSels = isMasterTable ? masterOptSels : selectedOptSels;

                // An empty list for this table returns Skipped, which counts as neither success
                // nor failure in the summary.
                if (tableOptSels.Count == 0)
                {
                    Logger.LogInfo($"SolveTableOptions: No {(isMasterTable ? "available options" : "selections")} to populate element {tableElem.Id}. Skipping.");
                    return TableProcessResult.Skipped;
                }

                // Grid dimensions
                string displayMode = GetContentType(tableElem);

                // One row per option up to the available rows; overflow adds columns.
                int availableRowsFromSpace = isMasterTable
                    ? MaxRowsPerColumn
                    : CalculateOptimalRowCount(doc, tableElem);
                // Rows per column never exceed the option count, so a short list gets a short
                // table. With 10 options and 40 rows of space, the result is 10 rows in one
                // column.
                int rowsPerColumn = CalculateRowsPerColumn(availableRowsFromSpace, tableOptSels.Count);
                UpdateNumberOfRowsParameter(paramTarget, rowsPerColumn, tableElem);

                int columnsNeeded = CalculateColumnsNeeded(displayMode, tableOptSels.Count, rowsPerColumn, MaxColumns);
                UpdateNumberOfColumnsParameter(paramTarget, columnsNeeded, tableElem);

                // Column width from the longest displayed string
                int longestLength = CalculateLongestStringLength(tableOptSels, displayMode);
                UpdateColumnWidthParameter(paramTarget, longestLength, columnsNeeded, tableElem);

                int maxSelectionsToFill = CalculateMaxSelectionsToFill(displayMode, rowsPerColumn, columnsNeeded);

                // Clear all parameters first
                ClearAllTableParameters(paramTarget, MaxColumns, MaxRowsPerColumn);

                // Fill parameters
                int actuallyFilled = FillTable(paramTarget, tableOptSels, displayMode, rowsPerColumn, maxSelectionsToFill, tableElem);

                // Log filling result
                LogFillResult(tableElem, actuallyFilled, tableOptSels.Count, rowsPerColumn, columnsNeeded);

                return TableProcessResult.Success;
            }
            catch (Exception ex)
            {
                AddFailureMessage(ex.StackTrace ?? "", $"Error processing table element for Element with Id =  {tableElem.Id} : {ex.Message}");
                Logger.LogWarning(ex);
                return TableProcessResult.Failure;
            }
        }

        /// <summary>
        /// Logs and reports the final solve summary.
        /// </summary>
        private static void ReportSolveSummary(int successCount, int failureCount)
        {
            Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(ReportSolveSummary)}");

            // Full success is only logged. Partial or total failure is also added to the
            // user-facing failure list.
            if (failureCount == 0 && successCount > 0)
            {
                Logger.LogInfo($"SolveTableOptions: Successfully processed {successCount} table(s).");
            }
            else if (successCount > 0)
            {
                AddFailureMessage("", "GarbeRen Table - Partial Success" +
                    $"Successfully updated {successCount} table(s), but {failureCount} failed.\r\n\r\n" +
                    "Check the output log for details. Ensure all tables have the required parameters.");
                Logger.LogInfo($"SolveTableOptions: Processed with errors - Success: {successCount}, Failed: {failureCount}");
            }
            else if (failureCount > 0)
            {
                AddFailureMessage("", $"Failed to update {failureCount} table(s).\r\n\r\n" +
                    "Check the output log for details. Ensure tables have the required parameters and are properly configured.");
                Logger.LogInfo($"SolveTableOptions: All table updates failed - Count: {failureCount}");
            }
        }

        /// <summary>
        /// Finds all GarbeRen Table instances in the document.
        /// </summary>
        private static List<Element> FindTableInstances(Document doc)
        {
            Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(FindTableInstances)}");

            FilteredElementCollector collector = new FilteredElementCollector(doc);
            collector.WhereElementIsNotElementType();
            collector.OfClass(typeof(FamilyInstance));

            return collector
                .Select(elem => new { elem, fi = elem as FamilyInstance })
                .Where(a => a.fi is not null && a.fi.Symbol.FamilyName == FamilyNameSelectedOptionsList)
                .Select(a => a.elem)
                .ToList();
        }

        /// <summary>
        /// Determines which table type to fill and calls the appropriate helper method.
        /// </summary>
        private static int FillTable(Element paramTarget, List<OptSel> tableOptSels, string displayMode, int rowsPerColumn, int maxSelectionsToFill, Element tableElem)
        {
            Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(FillTable)}");

            if (displayMode.ToLower() == displayBoth.ToLower())
            {
                return FillTableParametersBothMode(paramTarget, tableOptSels, rowsPerColumn, maxSelectionsToFill);
            }
            else
            {
                return FillTableParametersCodeNameMode(paramTarget, tableOptSels, displayMode, rowsPerColumn, maxSelectionsToFill, tableElem);
            }
        }

        /// <summary>
        /// Logs the result of filling a table.
        /// </summary>
        private static void LogFillResult(Element tableElem, int filled, int total, int rowsPerColumn, int columnsNeeded)
        {
            Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(LogFillResult)}");

            Logger.LogInfo($"SolveTableOptions: Filled {filled} of {total} options on element {tableElem.Id}. Table size: {rowsPerColumn} rows × {columnsNeeded} columns.");

            if (filled < total)
            {
                // Options beyond the grid's capacity are dropped silently from the sheet; only
                // this log records how many were lost.
                Logger.LogWarning($"SolveTableOptions: Element {tableElem.Id} holds {total} options but only {filled} fit the family's capacity ({MaxRowsPerColumn} rows × {MaxColumns} columns). {total - filled} were not shown.");
            }
        }

        /// <summary>
        /// Adds a failure message to the global application error list.
        /// </summary>
        private static void AddFailureMessage(string stackTrace, string message)
        {
            Logger.LogDebug($"{nameof(SelectedOptionsListTools)}.{nameof(AddFailureMessage)}");

            // If the application or its error list is not available, the message is dropped
            // without error.
            if (ExtApp.thisApp?.sl is not null)
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(stackTrace, message));
        }

        #endregion
        /// <summary>
        /// Represents the result of processing a single table instance.
        /// </summary>
        private enum TableProcessResult
        {
            /// <summary>Table updated successfully</summary>
            Success,

            /// <summary>Table update failed</summary>
            Failure,

            /// <summary>Table skipped (no options to show)</summary>
            Skipped
        }
    }
}
