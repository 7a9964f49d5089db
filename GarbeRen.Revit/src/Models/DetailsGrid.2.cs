/*
 * Lays out drafting views as viewports on a sheet by treating an area below the sheet's title
 * block corner as a grid of equal cells. The grid's occupancy is tracked in a matrix of CellStatus
 * values. Assigning the settings view model fixes the grid origin from the sheet's title block and
 * the cell size from the user's area and row and column counts. Assigning the current detail
 * measures that detail in whole cells. Callers check a position with DoesDetailFits, then call
 * InsertDetails, which places the viewport, snaps its top-left corner to the cell's top-left
 * corner and marks the covered cells Full. When the grid is built from existing viewports, the
 * cells those viewports overlap start out Full.
 */
using Autodesk.Revit.DB;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.ViewModels;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;

namespace GarbeRen.Revit.Models
{
    /// <summary>
    /// Cell sizes, the origin and all measurements are held in Revit internal units (feet); inch
    /// values from the settings pass through the conversion setters or ConvertToInternalUnits
    /// before use.
    /// </summary>
    public class DetailsGrid
    {
        /// <summary>
        /// Number of decimal places kept when IsViewportCellIntersecting compares viewport edges
        /// with cell edges.
        /// </summary>
        const int ROUNDNUMBERS = 1;
        /// <summary>
        /// Used by every transaction, collector and viewport call; it must be assigned before the
        /// view model, because the view model setter already queries it.
        /// </summary>
        private Document activeDoc;

        private DetailSettingsViewModel settingViewModel;
        /// <summary>
        /// Setting this recomputes the grid origin and the cell size, and both read ownerSheet and
        /// activeDoc, so the constructors assign those first. Assigning null skips the cell-size
        /// step, but SetInsertionPoint reads the view model whenever a sheet is set, so null is
        /// only usable while no sheet is set.
        /// </summary>
        public DetailSettingsViewModel SettingViewModelProperty 
        {
            get
            {
                return settingViewModel;
            }
            set
            {
                settingViewModel = value;
                //Set insertion point X = SourceContent.BoundingBox.Min.x + DistanceX and Y = SourceContent.BoundingBox.Max.y - DistanceY == The juncture of SourceContent's left boundary and upper boundary
                SetInsertionPoint();
                //Set row height and column width from DetailSettingsViewModel
                SetSizeOfCell();
            }
        }

        /// <summary>
        /// Viewports known to occupy the grid: those passed to the second constructor plus each one
        /// InsertDetails places.
        /// </summary>
        public List<Viewport> viewPorts;
        /// <summary>
        /// Occupancy indexed [row, column], with row 0 at the top and column 0 at the left,
        /// matching how GetTopLeftPointOfCurrentCell steps down and right from insertionPoint.
        /// </summary>
        public CellStatus[,] matrixGrid;
        /// <summary>
        /// Top-left corner of the grid on the sheet, in internal units; stays null if
        /// SetInsertionPoint never finds a matching title block.
        /// </summary>
        public XYZ insertionPoint;
        public ViewSheet ownerSheet;

        private double rowHeight;
        /// <summary>
        /// Takes inches and stores internal units, so the getter does not return what was set:
        /// setting 12 reads back as 1.0.
        /// </summary>
        public double rowHeightProperty
        {
            get
            {
                return rowHeight;
            }
            set
            {
                rowHeight = UnitUtils.ConvertToInternalUnits(value, UnitTypeId.Inches);
            }
        }
        private double colWidth;
        /// <summary>
        /// Same inch-to-internal conversion as rowHeightProperty: setting 6 reads back as 0.5.
        /// </summary>
        public double colWidthProperty
        {
            get
            {
                return colWidth;
            }
            set
            {
                colWidth = UnitUtils.ConvertToInternalUnits(value, UnitTypeId.Inches);
            }
        }

        private ViewDrafting currentDetail;
        /// <summary>
        /// Setting a non-null view measures it at once, which starts and rolls back a transaction,
        /// so this must not be set while another transaction is open on the document. Setting null
        /// leaves the cell counts of the previous detail unchanged.
        /// </summary>
        public ViewDrafting CurrentDetailProperty
        {
            get
            {
                return currentDetail;
            }
            set
            {
                currentDetail = value;
                SetSizeRelativeToCellOfCurrentDetail();
            }
        }
        /// <summary>
        /// Size of the current detail in whole cells, rounded up; DoesDetailFits, InsertDetails and
        /// GetInsertionPointOfDetail all read these counts.
        /// </summary>
        public int rowsOfCurrentDetailRelativeToCell;
        public int colsOfCurrentDetailRelativeToCell;
        /// <summary>
        /// Needs colWidth and rowHeight to be set already, which happens when the view model is
        /// assigned; otherwise the divisions below are by zero.
        /// </summary>
        private void SetSizeRelativeToCellOfCurrentDetail()
        {
            Logger.LogDebug(string.Format("{0}.{1}", "DetailsGrid", "SetSizeRelativeToCellOfCurrentDetail"));

            if (ownerSheet == null) { return; }
            if (CurrentDetailProperty == null) { return; }

            Outline OutlineOfCurrentDetail = GetOutlineOfCurrentDetail();

            double width = OutlineOfCurrentDetail.MaximumPoint.X - OutlineOfCurrentDetail.MinimumPoint.X;
            double height = OutlineOfCurrentDetail.MaximumPoint.Y - OutlineOfCurrentDetail.MinimumPoint.Y;

            // Rounded up so a detail covering any part of a cell claims the whole cell. A width of
            // 1.2 ft with 0.5 ft columns gives 2.4, so 3 columns; an exact 1.0 ft gives 2.
            colsOfCurrentDetailRelativeToCell = (int)(Math.Ceiling(width / this.colWidthProperty));
            rowsOfCurrentDetailRelativeToCell = (int)(Math.Ceiling(height / this.rowHeightProperty));
        }

        /// <summary>
        /// Measures the detail by placing a temporary viewport and then rolling it back, so nothing
        /// stays in the document. A failure is logged and rethrown after the rollback.
        /// </summary>
        private Outline GetOutlineOfCurrentDetail()
        {
            Logger.LogDebug(string.Format("{0}.{1}", "DetailsGrid", "GetOutlineOfCurrentDetail"));

            if (ownerSheet == null) { return null; }
            if (CurrentDetailProperty == null) { return null; }

            Outline result = null;
            // The viewport exists only to be measured; the success path and the failure path both
            // roll it back.
            using (var transaction = new Transaction(activeDoc, "Get data"))
            {
                transaction.Start();
                try
                {
                    // Placed at the grid origin, because only its size matters here and not its
                    // position.
                    Viewport aPreviewport = Viewport.Create(activeDoc, ownerSheet.Id, CurrentDetailProperty.Id, insertionPoint);

                    // Replace viewport title
                    UpdateViewportTitle(aPreviewport);

                    // Read after the type change, so the measured viewport matches the one
                    // InsertDetails will create.
                    result = aPreviewport.GetBoxOutline();

                    //include the title length
                    double titleLength = ConverterUnit.FromDisplayToInchesDouble(settingViewModel.TitleVerticalSpace.UserInputTypeDouble, this.settingViewModel.SourceDocument.DisplayUnitSystem, UnitTypeId.Millimeters);
                    // The converter yields inches, and this step turns them into internal units to
                    // match the outline.
                    titleLength = UnitUtils.ConvertToInternalUnits(titleLength, UnitTypeId.Inches);
                    //titleLength is set to 0 is using default settings (none)
                    if (titleLength == 0)
                    {
                        //Then get the default title length
                        Outline viewPortTitleOutline = aPreviewport.GetLabelOutline();
                        titleLength = viewPortTitleOutline.MaximumPoint.Y - viewPortTitleOutline.MinimumPoint.Y;
                    }
                    // Only the bottom edge moves, lowered by the title space so the row count
                    // leaves room for the title. For example, a box 0.8 ft tall with 0.1 ft of
                    // title space measures 0.9 ft.
                    result.MinimumPoint = new XYZ(result.MinimumPoint.X, result.MinimumPoint.Y - titleLength, result.MinimumPoint.Z);

                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                    // Rolled back before rethrowing so the temporary viewport never stays; the
                    // exception then propagates out of the CurrentDetailProperty setter.
                    transaction.RollBack();
                    throw;
                }
                // Reached only on success; the outline was obtained before the rollback and is
                // what the method returns.
                transaction.RollBack();
            }

            return result;
        }

        /// <summary>
        /// Divides the user's area evenly: a converted area height of 100 inches with NoOfRows "4"
        /// gives 25 inches per row, which the setter stores as about 2.083 ft. A count of "0" makes
        /// the size infinite.
        /// </summary>
        private void SetSizeOfCell()
        {
            Logger.LogDebug(string.Format("{0}.{1}", "DetailsGrid", "SetSizeOfCell"));

            // Without settings there is nothing to divide, so the previous cell size is kept.
            if (settingViewModel == null) { return; }

            //Calculate the row's height (inch) from the settingViewModel based on user input with/without units
            rowHeightProperty = ConverterUnit.FromDisplayToInchesDouble(
                settingViewModel.AreaHeight.UserInputTypeDouble,
                settingViewModel.SourceDocument.DisplayUnitSystem, UnitTypeId.Millimeters) / Conversions.ToDouble(settingViewModel.NoOfRows);

            //Calculate the column's width (inch) from the settingViewModel based on user input with/without units
            colWidthProperty = ConverterUnit.FromDisplayToInchesDouble(
                settingViewModel.AreaWidth.UserInputTypeDouble,
                settingViewModel.SourceDocument.DisplayUnitSystem, UnitTypeId.Millimeters) / Conversions.ToDouble(settingViewModel.NoOfColumns);
        }

        /// <summary>
        /// Origin is the title block's left edge moved right by X and its top edge moved down by Y.
        /// Any early return keeps the previous insertionPoint.
        /// </summary>
        private void SetInsertionPoint()
        {
            Logger.LogDebug(string.Format("{0}.{1}", "DetailsGrid", "SetInsertionPoint"));

            if (ownerSheet == null)
            {
                return;
            }

            if (settingViewModel.SelTemplateSheet == null)
            {
                return;
            }

            // Type id of the chosen template title block; the helper may replace it through the
            // ref parameter before matching.
            ElementId symbol_id = settingViewModel.SelTemplateSheet.Id;

            //Issue: Occasionally, the lot job failed as the selected template sheet is missing
            DetailSettingTools.HandleMissingTemplateSheetDuringLotJob(activeDoc, settingViewModel, ref symbol_id);

            // Scoped to the owner sheet, so only title blocks placed on this sheet are considered.
            FilteredElementCollector familyCollector = new FilteredElementCollector(activeDoc, ownerSheet.Id);
            familyCollector.OfCategory(BuiltInCategory.OST_TitleBlocks);
            familyCollector.OfClass(typeof(FamilyInstance));

            if (!familyCollector.Any())
            {
                return;
            }

            // Evaluated lazily, so Any and First each enumerate it; when several instances match,
            // the first one wins.
            IEnumerable<FamilyInstance> familyTitleBlocks = familyCollector
                .Select(tb => (FamilyInstance)tb)
                .Where(tb => tb.Symbol.Id == symbol_id);

            if (!familyTitleBlocks.Any())
            {
                return;
            }

            // Bounding box in sheet coordinates: Min.X is its left edge and Max.Y is its top edge.
            BoundingBoxXYZ xyz = familyTitleBlocks.First().get_BoundingBox(ownerSheet);
            var insertionPoint = new XYZ();

            // Offsets arrive in inches from the converter and become internal units to match the
            // bounding box.
            double distanceX = ConverterUnit.FromDisplayToInchesDouble(settingViewModel.X.UserInputTypeDouble, this.settingViewModel.SourceDocument.DisplayUnitSystem, UnitTypeId.Millimeters);
            distanceX = UnitUtils.ConvertToInternalUnits(distanceX, UnitTypeId.Inches);
            double distanceY = ConverterUnit.FromDisplayToInchesDouble(settingViewModel.Y.UserInputTypeDouble, this.settingViewModel.SourceDocument.DisplayUnitSystem, UnitTypeId.Millimeters);
            distanceY = UnitUtils.ConvertToInternalUnits(distanceY, UnitTypeId.Inches);

            //TopLeftPointWithIgnoringMargin
            insertionPoint = new XYZ(xyz.Min.X + distanceX, xyz.Max.Y - distanceY, insertionPoint.Z);

            this.insertionPoint = new XYZ();
            this.insertionPoint = insertionPoint;
        }

        /// <summary>
        /// Counts the rows from rowIndex to the bottom edge. With 4 rows, index 1 leaves 3 and
        /// index 4 leaves 0, and indexes beyond the grid also give 0.
        /// </summary>
        public int GetRowsOfLeftoverSpace(int rowIndex)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "DetailsGrid", "GetRowsOfLeftoverSpace"));

            int rowsOfLeftoverSpace = 0;
            int rows = matrixGrid.GetLength(0);

            if (rowIndex > rows)
            {
                return rowsOfLeftoverSpace;
            }

            rowsOfLeftoverSpace = rows - rowIndex;

            return rowsOfLeftoverSpace;
        }

        /// <summary>
        /// Same count for columns: with 5 columns, index 3 leaves 2.
        /// </summary>
        public int GetColsOfLeftoverSpace(int colIndex)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "DetailsGrid", "GetColsOfLeftoverSpace"));

            int colsOfLeftoverSpace = 0;
            int cols = matrixGrid.GetLength(1);

            if (colIndex > cols)
            {
                return colsOfLeftoverSpace;
            }

            colsOfLeftoverSpace = cols - colIndex;

            return colsOfLeftoverSpace;
        }

        /// <summary>
        /// True when no cell is Full in the inclusive rectangle from (rowIndex, colIndex) to
        /// (maxRowIndex, maxColIndex). A bound of -1 scans to the grid's last row or column, and
        /// the method returns at the first Full cell it finds.
        /// </summary>
        public bool IsSpaceAvailable(int rowIndex, int colIndex, int maxRowIndex = -1, int maxColIndex = -1)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "DetailsGrid", "IsSpaceAvailable"));

            bool empty = true;

            // The inclusive indexes become exclusive counts here: a maxRowIndex of 2 gives maxRows
            // 3.
            int maxRows = maxRowIndex == -1 ? matrixGrid.GetLength(0) : maxRowIndex + 1;
            int maxCols = maxColIndex == -1 ? matrixGrid.GetLength(1) : maxColIndex + 1;

            // When both last indexes are 0, only the single given cell is checked.
            if (maxRows - 1 == 0 && maxCols - 1 == 0)
            {
                empty = matrixGrid[rowIndex, colIndex] == CellStatus.Empty;
                return empty;
            }

            // When the last row index is 0, row 0 is scanned from colIndex to the last column.
            if (maxRows - 1 == 0)
            {
                for (int j = colIndex; j <= maxCols - 1; j++)
                {
                    if (matrixGrid[0, j] == CellStatus.Full)
                    {
                        empty = false;
                        return empty;
                    }
                }
            }
            else if (maxCols - 1 == 0)
            {
                for (int i = rowIndex; i <= maxRows - 1; i++)
                {
                    if (matrixGrid[i, 0] == CellStatus.Full)
                    {
                        empty = false;
                        return empty;
                    }
                }
            }
            else
            {
                // General case: every cell of the rectangle, row by row.
                for (int i = rowIndex; i <= maxRows - 1; i++)
                {
                    for (int j = colIndex; j <= maxCols - 1; j++)
                    {
                        if (matrixGrid[i, j] == CellStatus.Full)
                        {
                            empty = false;
                            return empty;
                        }
                    }
                }
            }

            return empty;
        }

        /// <summary>
        /// Tests whether the current detail, measured in cells, fits from (rowIndex, colIndex)
        /// inside the grid over non-Full cells. In a 4-by-5 grid, position (2, 3) leaves 2 rows and
        /// 2 columns, so a 3-row detail is refused before any cell is read.
        /// </summary>
        public bool DoesDetailFits(int rowIndex, int colIndex)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "DetailsGrid", "DoesDetailFits"));

            bool fit = true;

            int rowsOfLeftoverSpace = GetRowsOfLeftoverSpace(rowIndex);
            int colsOfLeftoverSpace = GetColsOfLeftoverSpace(colIndex);

            // The start position lies on or past the bottom or right edge.
            if (rowsOfLeftoverSpace == 0 || colsOfLeftoverSpace == 0)
            {
                return !fit;
            }
            if (rowsOfCurrentDetailRelativeToCell > rowsOfLeftoverSpace || colsOfCurrentDetailRelativeToCell > colsOfLeftoverSpace)
            {
                return !fit;
            }

            // Last indexes are inclusive: a 2-row detail starting at row 1 covers rows 1 and 2.
            int maxRowIndex = rowIndex + rowsOfCurrentDetailRelativeToCell - 1;
            int maxColIndex = colIndex + colsOfCurrentDetailRelativeToCell - 1;

            if (!IsSpaceAvailable(rowIndex, colIndex, maxRowIndex, maxColIndex))
            {
                return !fit;
            }

            return fit;
        }

        /// <summary>
        /// Writes into the same inclusive rectangle that IsSpaceAvailable reads. With the default
        /// bounds and a start of (0, 0) it fills the whole grid, which is how the grid gets
        /// cleared.
        /// </summary>
        public void SetStatusOfCell(CellStatus status, int rowIndex, int colIndex, int maxRowIndex = -1, int maxColIndex = -1)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "DetailsGrid", "SetStatusOfCell"));

            int maxRows = maxRowIndex == -1 ? matrixGrid.GetLength(0) : maxRowIndex + 1;
            int maxCols = maxColIndex == -1 ? matrixGrid.GetLength(1) : maxColIndex + 1;

            if (maxRows - 1 == 0 && maxCols - 1 == 0)
            {
                matrixGrid[rowIndex, colIndex] = status;
            }
            else if (maxRows - 1 == 0)
            {
                for (int j = colIndex; j <= maxCols - 1; j++)
                {
                    matrixGrid[0, j] = status;
                }

            }
            else if (maxCols - 1 == 0)
            {
                for (int i = rowIndex; i <= maxRows - 1; i++)
                {
                    matrixGrid[i, 0] = status;
                }
            }
            else
            {
                for (int i = rowIndex; i <= maxRows - 1; i++)
                {
                    for (int j = colIndex; j <= maxCols - 1; j++)
                    {
                        matrixGrid[i, j] = status;
                    }
                }
            }
        }

        /// <summary>
        /// Returns null when no detail is set; otherwise returns the centre of the cells the detail
        /// spans. With origin (0, 0), 1 ft columns, 0.5 ft rows, and a detail 3 columns wide and 2
        /// rows tall at row 1, column 2, the cell corner is (2, -0.5) and the centre is (3.5,
        /// -1.0).
        /// </summary>
        public XYZ GetInsertionPointOfDetail(int rowIndex, int colIndex)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "DetailsGrid", "GetInsertionPointOfDetail"));

            XYZ insertionPointOfDetail = null;

            if (currentDetail == null)
            {
                return insertionPointOfDetail;
            }

            XYZ topLeftOfCurrentCell = GetTopLeftPointOfCurrentCell(rowIndex, colIndex);

            //Point in the middle of the current detail
            insertionPointOfDetail = new XYZ(
                topLeftOfCurrentCell.X + this.colsOfCurrentDetailRelativeToCell * this.colWidthProperty / 2,
                topLeftOfCurrentCell.Y - this.rowsOfCurrentDetailRelativeToCell * this.rowHeightProperty / 2,
                topLeftOfCurrentCell.Z);

            return insertionPointOfDetail;
        }

        /// <summary>
        /// A caught failure rolls the transaction back, so changes made before the exception
        /// do not stay in the document while false is returned. The current detail is cleared afterwards.
        /// </summary>
        public bool InsertDetails(int rowIndex, int colIndex, ViewDraftingModel detail)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "DetailsGrid", "InsertDetails"));

            bool inserted = false;
            // Setting the detail measures it in its own transaction, which ends before the insert
            // transaction below starts.
            this.CurrentDetailProperty = detail.ViewDrafting;

            using (var transaction = new Transaction(activeDoc, "Insert detail"))
            {
                transaction.Start();
                try
                {
                    XYZ insertionPointOfDetail = GetInsertionPointOfDetail(rowIndex, colIndex);
                    // Viewport.Create takes the point as the viewport's centre, so the viewport
                    // starts centred on its cells.
                    Viewport viewport = Viewport.Create(activeDoc, this.ownerSheet.Id, detail.ViewDrafting.Id, insertionPointOfDetail);

                    UpdateViewportTitle(viewport);
                    AlignViewportTitle(viewport);

                    // Centring alone leaves the top-left corner wherever the viewport's size puts
                    // it; this move places that corner exactly on the cell's top-left corner.
                    MoveViewportToTopLeftPointOfGrid(rowIndex, colIndex, viewport);

                    viewPorts.Add(viewport);

                    // Marks the same block of cells that DoesDetailFits checks.
                    int maxRowIndex = rowIndex + this.rowsOfCurrentDetailRelativeToCell - 1;
                    int maxColIndex = colIndex + this.colsOfCurrentDetailRelativeToCell - 1;

                    SetStatusOfCell(CellStatus.Full, rowIndex, colIndex, maxRowIndex, maxColIndex);

                    inserted = true;
                }
                catch (Exception ex)
                {
                    inserted = false;
                    Logger.LogWarning(ex);
                }
                // Commits only when every step above succeeded.
                if (inserted)
                {
                    transaction.Commit();
                }
                else
                {
                    transaction.RollBack();
                }
            }

            // Cleared so GetInsertionPointOfDetail returns null until the next detail is set; this
            // detail's cell counts remain.
            this.CurrentDetailProperty = null;
            return inserted;
        }

        /// <summary>
        /// Keeps the label's vertical offset and sets its horizontal offset to the user's title
        /// offset plus the box's left edge minus the label's left edge.
        /// </summary>
        private void AlignViewportTitle(Viewport vp)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "DetailsGrid", "AlignViewportTitle"));

            Outline boxOutline = vp.GetBoxOutline();
            Outline labelOutline = vp.GetLabelOutline();
            //real title center y should be "insertionPoint.Y - cellHeightOfCurrentDetail * (rowHeightProperty - 0.5)" ideally
            //so that in this horizontal direction, it'll be align to outer area of cell rather than inner margin
            double titleHorizontalOffset = ConverterUnit.FromDisplayToInchesDouble(settingViewModel.TitleHorizontalOffset.UserInputTypeDouble, this.settingViewModel.SourceDocument.DisplayUnitSystem, UnitTypeId.Millimeters);
            titleHorizontalOffset = UnitUtils.ConvertToInternalUnits(titleHorizontalOffset, UnitTypeId.Inches);
            double labelCenterX = titleHorizontalOffset + boxOutline.MinimumPoint.X - labelOutline.MinimumPoint.X;
            // Carried over from the current offset, so only the horizontal position changes.
            double labelCenterY = vp.LabelOffset.Y;
            vp.LabelOffset = new XYZ(labelCenterX, labelCenterY, 0);
        }

        /// <summary>
        /// Does nothing when no title type is selected, which leaves the viewport's default type in
        /// place; the helper may swap the id through its ref parameter before it is applied.
        /// </summary>
        private void UpdateViewportTitle(Viewport vp)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "DetailsGrid", "UpdateViewportTitle"));

            if (settingViewModel.SelTemplateViewTitle != null)
            {
                ElementId title_id = settingViewModel.SelTemplateViewTitle.Id;
                //Issue: Occasionally, the lot job failed as the selected viewport title is missing
                DetailSettingTools.HandleMissingViewportTitleDuringLotJob(activeDoc, settingViewModel, ref title_id);

                vp.ChangeTypeId(title_id);
            }
        }

        /// <summary>
        /// Moves the viewport by the cell's top-left corner minus the viewport's current top-left
        /// corner (bounding box Min.X, Max.Y). A corner at (3.2, 1.1) and a cell corner at (3.0,
        /// 1.5) give a move of (-0.2, 0.4).
        /// </summary>
        private void MoveViewportToTopLeftPointOfGrid(int rowIndex, int colIndex, Viewport vp)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "DetailsGrid", "MoveViewportToTopLeftPointOfGrid"));

            BoundingBoxXYZ bboxOfVp0 = vp.get_BoundingBox(ownerSheet);
            double vpPointOfUpperLeftX = bboxOfVp0.Min.X;
            double vpPointOfUpperLeftY = bboxOfVp0.Max.Y;

            XYZ pointOfUpperLeftOfVp = new XYZ();
            pointOfUpperLeftOfVp = new XYZ(vpPointOfUpperLeftX, vpPointOfUpperLeftY, pointOfUpperLeftOfVp.Z);

            XYZ topLeftOfCurrentCell = GetTopLeftPointOfCurrentCell(rowIndex, colIndex);

            // Z comes from a fresh XYZ, so it is 0 and the move stays in the sheet plane.
            ElementTransformUtils.MoveElement(activeDoc, vp.Id, new XYZ(
                topLeftOfCurrentCell.X - pointOfUpperLeftOfVp.X,
                topLeftOfCurrentCell.Y - pointOfUpperLeftOfVp.Y,
                pointOfUpperLeftOfVp.Z));
        }

        /// <summary>
        /// Column steps go right (+X) and row steps go down (-Y) from insertionPoint. With 0.5 ft
        /// rows and 1 ft columns, row 2, column 1 lies 1 ft right of and 1 ft below the origin.
        /// </summary>
        private XYZ GetTopLeftPointOfCurrentCell(int rowIndex, int colIndex)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "DetailsGrid", "GetTopLeftPointOfCurrentCell"));

            //Relative to the insertonPoint of sheet
            XYZ topLeftCenter = insertionPoint;
            XYZ topLeftOfCurrentCell = new XYZ(
                topLeftCenter.X + colIndex * this.colWidthProperty,
                topLeftCenter.Y - rowIndex * this.rowHeightProperty,
                topLeftCenter.Z);

            return topLeftOfCurrentCell;
        }

        /// <summary>
        /// Rebuilds occupancy from viewPorts by clearing every cell, then marking Full each cell
        /// that at least one viewport overlaps. It tests each cell against the viewports and stops
        /// at the first hit for that cell.
        /// </summary>
        private void GetStatusOfCells(int rows, int columns)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "DetailsGrid", "GetStatusOfCells"));

            int rowIndex = 0;
            int colIndex = 0;
            // The default bounds clear the whole grid before marking.
            SetStatusOfCell(CellStatus.Empty, rowIndex, colIndex);

            CellStatus status = CellStatus.Full;

            if (rows - 1 == 0 && columns - 1 == 0)
            {
                foreach (Viewport viewport in viewPorts)
                {
                    if (IsViewportCellIntersecting(viewport, rowIndex, colIndex))
                    {
                        matrixGrid[rowIndex, colIndex] = status;
                        break;
                    }
                }
            }
            else if (rows - 1 == 0)
            {
                for (int colIndexTemp = colIndex; colIndexTemp <= columns - 1; colIndexTemp++)
                {
                    foreach (Viewport viewport in viewPorts)
                    {
                        if (IsViewportCellIntersecting(viewport, 0, colIndexTemp))
                        {
                            matrixGrid[0, colIndexTemp] = status;
                            break;
                        }
                    }
                }
            }
            else if (columns - 1 == 0)
            {
                for (int rowIndexTemp = rowIndex; rowIndexTemp <= rows - 1; rowIndexTemp++)
                {
                    foreach (Viewport viewport in viewPorts)
                    {
                        if (IsViewportCellIntersecting(viewport, rowIndexTemp, 0))
                        {
                            matrixGrid[rowIndexTemp, 0] = status;
                            break;
                        }
                    }
                }
            }
            else
            {
                for (int rowIndexTemp = rowIndex; rowIndexTemp <= rows - 1; rowIndexTemp++)
                {
                    for (int colIndexTemp = colIndex; colIndexTemp <= columns - 1; colIndexTemp++)
                    {
                        foreach (Viewport viewport in viewPorts)
                        {
                            if (IsViewportCellIntersecting(viewport, rowIndexTemp, colIndexTemp))
                            {
                                matrixGrid[rowIndexTemp, colIndexTemp] = status;
                                break;
                            }
                        }
                    }
                }
            }
        }

        //Check whether a viewport is intersecting a cell, which is in a specific row and column
        private bool IsViewportCellIntersecting(Viewport vp, int rowIndex, int colIndex)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "DetailsGrid", "IsViewportCellIntersecting"));

            // Starts true and becomes false when the boxes are apart on either axis; edges that
            // only touch count as apart.
            bool intersecting = true;

            BoundingBoxXYZ bboxOfVp = vp.get_BoundingBox(ownerSheet);
            double pointMaxXOfVp = bboxOfVp.Max.X;
            double pointMinXOfVp = bboxOfVp.Min.X;
            double pointMaxYOfVp = bboxOfVp.Max.Y;
            double pointMinYOfVp = bboxOfVp.Min.Y;

            XYZ topLeftCenter = insertionPoint;
            // Cell edges come from insertionPoint: columns run right and rows run down, so the
            // cell's top is at rowIndex and its bottom at rowIndex + 1.
            double pointMaxXOfCell = topLeftCenter.X + (colIndex + 1) * this.colWidthProperty;
            double pointMinXOfCell = topLeftCenter.X + colIndex * this.colWidthProperty;
            double pointMaxYOfCell = topLeftCenter.Y - rowIndex * this.rowHeightProperty;
            double pointMinYOfCell = topLeftCenter.Y - (rowIndex + 1) * this.rowHeightProperty;

            //Need to keep decimal places consistent before comparing to avoid floating-point error (which caused 4+1 rows become 5 rows occasionally)
            if (Math.Round(pointMaxXOfVp, ROUNDNUMBERS) <= Math.Round(pointMinXOfCell, ROUNDNUMBERS) || Math.Round(pointMinXOfVp, ROUNDNUMBERS) >= Math.Round(pointMaxXOfCell, ROUNDNUMBERS))
            {
                // Apart on X. For example, a viewport right edge of 2.04 ft rounds to 2.0, equal
                // to a cell left edge of 2.0, so they do not intersect.
                intersecting = false;
            }

            if (Math.Round(pointMinYOfVp, ROUNDNUMBERS) >= Math.Round(pointMaxYOfCell, ROUNDNUMBERS) || Math.Round(pointMaxYOfVp, ROUNDNUMBERS) <= Math.Round(pointMinYOfCell, ROUNDNUMBERS))
            {
                intersecting = false;
            }

            return intersecting;
        }


        /// <summary>
        /// Builds an all-Empty grid for a sheet with no placed details.
        /// </summary>
        public DetailsGrid(Document activeDoc, ViewSheet sheet, DetailSettingsViewModel viewModel)
        {
            this.activeDoc = activeDoc;
            this.ownerSheet = sheet;
            // Assigned after activeDoc and ownerSheet because the setter already uses both to
            // compute the origin and cell size.
            this.SettingViewModelProperty = viewModel;

            string noOfRows = viewModel.NoOfRows;
            string noOfColumns = viewModel.NoOfColumns;

            // Sized from the counts entered as strings: "4" rows and "5" columns give a 4-by-5
            // array.
            matrixGrid = new CellStatus[(int)Math.Round(Conversions.ToDouble(noOfRows) - 1) + 1, (int)Math.Round(Conversions.ToDouble(noOfColumns) - 1) + 1];
            // The default bounds set every cell to Empty.
            SetStatusOfCell(CellStatus.Empty, 0, 0);

            this.viewPorts = new List<Viewport>();
        }

        /// <summary>
        /// Builds a grid for a sheet that already holds viewports and marks the cells they cover as
        /// Full.
        /// </summary>
        public DetailsGrid(Document activeDoc, ViewSheet sheet, DetailSettingsViewModel viewModel, List<Viewport> viewPorts)
        {
            this.activeDoc = activeDoc;
            this.ownerSheet = sheet;
            this.SettingViewModelProperty = viewModel;

            string noOfRows = viewModel.NoOfRows;
            string noOfColumns = viewModel.NoOfColumns;

            matrixGrid = new CellStatus[(int)Math.Round(Conversions.ToDouble(noOfRows) - 1) + 1, (int)Math.Round(Conversions.ToDouble(noOfColumns) - 1) + 1];

            // Copied into a new list, so InsertDetails adding to it leaves the caller's list
            // unchanged.
            this.viewPorts = new List<Viewport>(viewPorts);

            // Must run after matrixGrid and viewPorts are assigned, since it writes the first and
            // reads the second.
            GetStatusOfCells(Conversions.ToInteger(noOfRows), Conversions.ToInteger(noOfColumns));
        }
    }
}
