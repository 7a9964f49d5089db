using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.ViewModels;
using Microsoft.VisualBasic.CompilerServices;
using Autodesk.Revit.UI;

namespace GarbeRen.Revit.Models
{
	/// <summary>
	/// Divides a sheet area into NoOfRows by NoOfColumns cells, indexed [row, column] from the
	/// top-left. Rows grow downward, so Y decreases as the row index rises. A detail takes a block
	/// of whole cells, anchored at the block's top-left cell.
	/// </summary>
	public class DetailsGrid
	{
		private Document activeDoc;
		// Manage settings
		private DetailSettingsViewModel settingViewModel;

		const int ROUNDNUMBERS = 1;
		// Viewports placed on the sheet
		public List<Viewport> viewPorts;
		/// <summary>
		/// Each cell is Empty or Full. The first dimension is rows and the second is columns.
		/// </summary>
		public CellStatus[,] matrixGrid;

		// Save insertion point of first detail on current sheet
		public XYZ insertionPoint;

		// Save sheet of first detail
		public ViewSheet ownerSheet;
		// Save size of cell
		private double rowHeight;
		private double colWidth;
		private ViewDrafting currentDetail;
		/// <summary>
		/// Number of cells the current detail spans, rounded up. These are recomputed only when
		/// CurrentDetailProperty gets a non-null view.
		/// </summary>
		public int rowsOfCurrentDetailRelativeToCell;
		public int colsOfCurrentDetailRelativeToCell;
		public DetailSettingsViewModel SettingViewModelProperty
		{
			get
			{
				return settingViewModel;
			}
			set
			{
				settingViewModel = value;
				// SetInsertionPoint reads activeDoc and ownerSheet. Without a sheet it returns
				// early and insertionPoint keeps its previous value, which is null on a new grid.
				SetInsertionPoint();
				SetSizeOfCell();
			}
		}
		public double rowHeightProperty
		{
			get
			{
				return rowHeight;
			}
			set
			{
				// The value is taken in inches and stored in Revit internal feet, so the getter
				// returns feet: setting 6 reads back as 0.5.
				rowHeight = UnitUtils.ConvertToInternalUnits(value, UnitTypeId.Inches);
			}
		}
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
		public ViewDrafting CurrentDetailProperty
		{
			get
			{
				return currentDetail;
			}
			set
			{
				currentDetail = value;
				// A non-null detail opens and rolls back its own transaction on activeDoc. Setting
				// null returns early and leaves the previous span counts in place.
				SetSizeRelativeToCellOfCurrentDetail();
			}
		}
		// Private methods

		// Set size relative to cell of current detail
		private void SetSizeRelativeToCellOfCurrentDetail()
		{
			Logger.LogDebug($"{nameof(DetailsGrid)}.{nameof(SetSizeRelativeToCellOfCurrentDetail)}");
			if (ownerSheet is null)
				return;
			if (CurrentDetailProperty is null)
				return;
			Outline occupiedOutline = GetOutlineOfCurrentDetail();
			if (occupiedOutline is null)
				return;
			double currentDetailWidth = occupiedOutline.MaximumPoint.X - occupiedOutline.MinimumPoint.X;
			double currentDetailHeight = occupiedOutline.MaximumPoint.Y - occupiedOutline.MinimumPoint.Y;
			// Partial cells round up. A detail 0.9 ft wide in 0.4 ft columns gives 2.25, so it
			// spans 3 columns.
			colsOfCurrentDetailRelativeToCell = (int)Math.Ceiling(currentDetailWidth / colWidthProperty);
			rowsOfCurrentDetailRelativeToCell = (int)Math.Ceiling(currentDetailHeight / rowHeightProperty);
		}

		// Get outline of current detail
		private Outline GetOutlineOfCurrentDetail()
		{
			Logger.LogDebug($"{nameof(DetailsGrid)}.{nameof(GetOutlineOfCurrentDetail)}");
			if (ownerSheet is null)
				return null;
			if (CurrentDetailProperty is null)
				return null;
			Outline result = null;
			// A throwaway viewport is placed only to measure the detail. The rollback below
			// removes it from the document.
			using (Transaction t = new Transaction(activeDoc, "Get data"))
			{
				t.Start();
				try
				{
					// Create a quick viewport to get outline
					Viewport testVp = Viewport.Create(activeDoc, ownerSheet.Id, CurrentDetailProperty.Id, insertionPoint);
					// The title type is applied before measuring because it changes the label's
					// size.
					UpdateViewportTitle(testVp);
					// Get box outline but label never follows the box, so we need handling shift.
					result = testVp.GetBoxOutline();
					// Get label offset to determine outline
					double labelOffset = ConverterUnit.FromDisplayToInchesDouble(settingViewModel.TitleVerticalSpace.UserInputTypeDouble, settingViewModel.SourceDocument.DisplayUnitSystem, UnitTypeId.Millimeters);
					// The helper's result is treated as inches and converted to internal feet.
					labelOffset = UnitUtils.ConvertToInternalUnits(labelOffset, UnitTypeId.Inches);
					// Get label outline for calculate shift in case that we don't set space beetween title and detail.
					// Label outline always larger to box outline, so we need update minimum point to adapt label outline.
					if (labelOffset == 0)
					{
						// Get label height if label's offset is zero
						Outline labelOutline = testVp.GetLabelOutline();
						labelOffset = labelOutline.MaximumPoint.Y - labelOutline.MinimumPoint.Y;
					}
					// The title sits below the box, so the bottom edge is lowered to count the
					// title in the detail's height. It drops by the title spacing, or by the
					// label's own height when the spacing is zero.
					result.MinimumPoint = new XYZ(result.MinimumPoint.X, result.MinimumPoint.Y - labelOffset, result.MinimumPoint.Z);
				}
				catch (Exception ex)
				{
					Logger.LogWarning(ex);
				}
				// This always rolls back, even after an exception. In that case result is null if
				// creation failed, or the box outline without the title shift.
				t.RollBack();
			}
			return result;
		}

		// Set size of cell
		private void SetSizeOfCell()
		{
			Logger.LogDebug($"{nameof(DetailsGrid)}.{nameof(SetSizeOfCell)}");
			if (settingViewModel is null)
				return;
			rowHeightProperty = ConverterUnit.FromDisplayToInchesDouble(settingViewModel.AreaHeight.UserInputTypeDouble, settingViewModel.SourceDocument.DisplayUnitSystem, UnitTypeId.Millimeters) / Conversions.ToDouble(settingViewModel.NoOfRows);
			colWidthProperty = ConverterUnit.FromDisplayToInchesDouble(settingViewModel.AreaWidth.UserInputTypeDouble, settingViewModel.SourceDocument.DisplayUnitSystem, UnitTypeId.Millimeters) / Conversions.ToDouble(settingViewModel.NoOfColumns);
		}

		// Set insertion point
		private void SetInsertionPoint()
		{
			Logger.LogDebug($"{nameof(DetailsGrid)}.{nameof(SetInsertionPoint)}");
			if (ownerSheet is null)
				return;
			if (settingViewModel.SelTemplateSheet is null)
				return;
			// Set insertion point according to imagetype of template sheet
			ElementId selTemplateSheetId = settingViewModel.SelTemplateSheet.Id;
			// The helper may replace the id through ref.
			DetailSettingTools.HandleMissingTemplateSheetDuringLotJob(activeDoc, settingViewModel, ref selTemplateSheetId);

			// Only instances of the template sheet's image type on this sheet anchor the grid, and
			// the first match wins. With no match, insertionPoint is left unchanged.
			FilteredElementCollector imageInstances = new FilteredElementCollector(activeDoc, ownerSheet.Id);
			imageInstances.OfCategory(BuiltInCategory.OST_ImageViews);
			imageInstances.OfClass(typeof(FamilyInstance));
			if (!imageInstances.Any())
				return;
			// Get image type of each instance to ensure name
			var imageNoTitles = imageInstances.Select(tb => (FamilyInstance)tb).Where(tb => tb.Symbol.Id == selTemplateSheetId);
			if (!imageNoTitles.Any())
				return;
			BoundingBoxXYZ insertionBox = imageNoTitles.First().get_BoundingBox(ownerSheet);
			XYZ newInsertionPoint = new XYZ();
			double offsetHorizontal = ConverterUnit.FromDisplayToInchesDouble(settingViewModel.X.UserInputTypeDouble, settingViewModel.SourceDocument.DisplayUnitSystem, UnitTypeId.Millimeters);
			offsetHorizontal = UnitUtils.ConvertToInternalUnits(offsetHorizontal, UnitTypeId.Inches);
			double offsetVertical = ConverterUnit.FromDisplayToInchesDouble(settingViewModel.Y.UserInputTypeDouble, settingViewModel.SourceDocument.DisplayUnitSystem, UnitTypeId.Millimeters);
			offsetVertical = UnitUtils.ConvertToInternalUnits(offsetVertical, UnitTypeId.Inches);
			// The grid's top-left is the image's top-left corner, moved right by X and down by Y.
			// Z is 0.
			newInsertionPoint = new XYZ(insertionBox.Min.X + offsetHorizontal, insertionBox.Max.Y - offsetVertical, newInsertionPoint.Z);

			insertionPoint = new XYZ();
			insertionPoint = newInsertionPoint;
		}

		public int GetRowsOfLeftoverSpace(int rowIndex)
		{
			// Counts rows from rowIndex to the last row: with 5 rows, index 3 leaves 2. An index
			// equal to or beyond the row count gives 0.
			Logger.LogDebug($"{nameof(DetailsGrid)}.{nameof(GetRowsOfLeftoverSpace)}");
			int rowsOfLeftoverSpace = 0;
			int noOfRows = matrixGrid.GetLength(0);

			// Calculate rows of left over
			if (rowIndex > noOfRows)
				return rowsOfLeftoverSpace;
			rowsOfLeftoverSpace = noOfRows - rowIndex;
			return rowsOfLeftoverSpace;
		}
		public int GetColsOfLeftoverSpace(int colIndex)
		{
			// Same rule for columns.
			Logger.LogDebug($"{nameof(DetailsGrid)}.{nameof(GetColsOfLeftoverSpace)}");
			int colsOfLeftoverSpace = 0;
			int noOfCols = matrixGrid.GetLength(1);

			// Calculate cols of left over
			if (colIndex > noOfCols)
				return colsOfLeftoverSpace;
			colsOfLeftoverSpace = noOfCols - colIndex;
			return colsOfLeftoverSpace;
		}

		// Determine if the range is available
		public bool IsSpaceAvailable(int rowIndex, int colIndex, int maxRowIndex = -1, int maxColIndex = -1)
		{
			Logger.LogDebug($"{nameof(DetailsGrid)}.{nameof(IsSpaceAvailable)}");
			bool result = true;
			// Max indices are inclusive, and -1 means up to the grid edge. noOfRows and noOfCols
			// are one past the last index checked. The check fails at the first Full cell in the
			// block.
			int noOfRows = maxRowIndex == -1 ? matrixGrid.GetLength(0) : maxRowIndex + 1;
			int noOfCols = maxColIndex == -1 ? matrixGrid.GetLength(1) : maxColIndex + 1;

			// Check status of cell at colIndex and rowIndex
			if (noOfRows - 1 == 0 && noOfCols - 1 == 0)
			{
				// A one-cell block tests for Empty, while the wider branches below test for Full.
				result = matrixGrid[rowIndex, colIndex] == CellStatus.Empty;
				return result;
			}
			// Check status of cells at colIndex and rowIndex to the max index of columns
			if (noOfRows - 1 == 0)
			{
				// A last row index of 0 scans only row 0, whatever rowIndex is.
				for (int i = colIndex; i <= noOfCols - 1; i++)
				{
					if (matrixGrid[0, i] == CellStatus.Full)
					{
						result = false;
						return result;
					}
				}
			}
			// Check status of cells at colIndex and rowIndex to the max rows of index
			else if (noOfCols - 1 == 0)
			{
				// A last column index of 0 scans only column 0, whatever colIndex is.
				for (int i = rowIndex; i <= noOfRows - 1; i++)
				{
					if (matrixGrid[i, 0] == CellStatus.Full)
					{
						result = false;
						return result;
					}
				}
			}
			else
			{
				// Check status of cells at colIndex and rowIndex to the max index of columns and rows
				for (int i = rowIndex; i <= noOfRows - 1; i++)
				{
					for (int j = colIndex; j <= noOfCols - 1; j++)
					{
						if (matrixGrid[i, j] == CellStatus.Full)
						{
							result = false;
							return result;
						}
					}
				}
			}
			return result;
		}

		// Determine if 1 detail is able to insert?
		public bool DoesDetailFits(int rowIndex, int colIndex)
		{
			Logger.LogDebug($"{nameof(DetailsGrid)}.{nameof(DoesDetailFits)}");
			bool result = true;

			// If (colIndex, rowIndex) is out of range, return false directly
			int noOfRowsOfLeftoverSpace = GetRowsOfLeftoverSpace(rowIndex);
			int noOfColsOfLeftoverSpace = GetColsOfLeftoverSpace(colIndex);
			if (noOfRowsOfLeftoverSpace == 0 || noOfColsOfLeftoverSpace == 0)
				return !result;

			// If leftover space is smaller than size of current detail, return false directly
			if (rowsOfCurrentDetailRelativeToCell > noOfRowsOfLeftoverSpace || colsOfCurrentDetailRelativeToCell > noOfColsOfLeftoverSpace)
				return !result;


			// Check if all of rows and columns are empty, if yes, set maxRow and maxCol
			int maxRow = rowIndex + rowsOfCurrentDetailRelativeToCell - 1;
			int maxCol = colIndex + colsOfCurrentDetailRelativeToCell - 1;
			if (!IsSpaceAvailable(rowIndex, colIndex, maxRow, maxCol))
				return !result;
			return result;
		}
		// Set status of cell
		public void SetStatusOfCell(CellStatus status, int rowIndex, int colIndex, int maxRowIndex = -1, int maxColIndex = -1)
		{
			Logger.LogDebug($"{nameof(DetailsGrid)}.{nameof(SetStatusOfCell)}");
			// Same inclusive range and -1 rule as IsSpaceAvailable. Indices are not clamped, so a
			// range past the grid throws IndexOutOfRangeException.
			int noOfRows = maxRowIndex == -1 ? matrixGrid.GetLength(0) : maxRowIndex + 1;
			int noOfCols = maxColIndex == -1 ? matrixGrid.GetLength(1) : maxColIndex + 1;
			// Set status for cell at colIndex and rowIndex
			if (noOfRows - 1 == 0 && noOfCols - 1 == 0)
				matrixGrid[rowIndex, colIndex] = status;
			// Set status for cells at colIndex and rowIndex to the max index of columns
			else if (noOfRows - 1 == 0)
			{
				for (int i = colIndex; i <= noOfCols - 1; i++)
					matrixGrid[0, i] = status;
			}
			// Set status for cells at colIndex and rowIndex to the max rows of index
			else if (noOfCols - 1 == 0)
			{
				for (int i = rowIndex; i <= noOfRows - 1; i++)
					matrixGrid[i, 0] = status;
			}
			else
			{
				// Set status for cells at colIndex and rowIndex to the max index of columns and rows
				for (int i = rowIndex; i <= noOfRows - 1; i++)
				{
					for (int j = colIndex; j <= noOfCols - 1; j++)
						matrixGrid[i, j] = status;
				}
			}
		}

		// Get insertion point of detail
		public XYZ GetInsertionPointOfDetail(int rowIndex, int colIndex)
		{
			Logger.LogDebug($"{nameof(DetailsGrid)}.{nameof(GetInsertionPointOfDetail)}");
			XYZ insertPoint = null;

			// If current detail is not seted, return
			if (currentDetail is null)
				return insertPoint;
			XYZ leftTop = GetTopLeftPointOfCurrentCell(rowIndex, colIndex);
			// Calculate insertion point of cell
			insertPoint = new XYZ(leftTop.X + colsOfCurrentDetailRelativeToCell * colWidthProperty / 2, leftTop.Y - rowsOfCurrentDetailRelativeToCell * rowHeightProperty / 2, leftTop.Z);
			return insertPoint;
		}

		// Insert detail
		public bool InsertDetails(int rowIndex, int colIndex, ViewDraftingModel detail)
		{
			Logger.LogDebug($"{nameof(DetailsGrid)}.{nameof(InsertDetails)}");
			bool result = false;
			// This is set before the transaction starts because measuring the span opens and rolls
			// back its own transaction.
			CurrentDetailProperty = detail.ViewDrafting;
			using (Transaction t = new Transaction(activeDoc, "Insert detail"))
			{
				t.Start();
				try
				{
					XYZ insertPoint = GetInsertionPointOfDetail(rowIndex, colIndex);
					// The centre is only a first position. The title type changes the label's
					// size, so alignment comes next. The final move snaps the viewport's corner to
					// the cell.
					Viewport vp = Viewport.Create(activeDoc, ownerSheet.Id, detail.ViewDrafting.Id, insertPoint);
					// Set viewport's title of current detail
					UpdateViewportTitle(vp);
					// Align viewport's title
					AlignViewportTitle(vp);
					// Move viewport to top-left point of current cell
					MoveViewportToTopLeftPointOfGrid(rowIndex, colIndex, vp);
					viewPorts.Add(vp);
					// Update status of cell
					int maxRow = rowIndex + rowsOfCurrentDetailRelativeToCell - 1;
					int maxCol = colIndex + colsOfCurrentDetailRelativeToCell - 1;
					// Cells are marked Full only after every step above ran without an exception.
					SetStatusOfCell(CellStatus.Full, rowIndex, colIndex, maxRow, maxCol);
					result = true;
				}
				catch (Exception ex)
				{
					result = false;
					Logger.LogWarning(ex);
				}
				if (result)
					t.Commit();
				else
					t.RollBack();
			}
			// Clearing the detail keeps the span counts from this insert.
			CurrentDetailProperty = null;
			return result;
		}

		// Adjust title of viewport
		private void AlignViewportTitle(Viewport vp)
		{
			Logger.LogDebug($"{nameof(DetailsGrid)}.{nameof(AlignViewportTitle)}");
			Outline allOutline = vp.GetBoxOutline();
			Outline titleOutline = vp.GetLabelOutline();
			// Get horizontal offset of title
			double horizontalOffset = ConverterUnit.FromDisplayToInchesDouble(settingViewModel.TitleHorizontalOffset.UserInputTypeDouble, settingViewModel.SourceDocument.DisplayUnitSystem, UnitTypeId.Millimeters);
			horizontalOffset = UnitUtils.ConvertToInternalUnits(horizontalOffset, UnitTypeId.Inches);
			// The title's left edge is placed the configured offset right of the box's left edge,
			// and the Y offset is kept. With the box left at 1.00, the title left at 1.20 and an
			// offset of 0.05, the X offset becomes -0.15.
			double shiftX = horizontalOffset + allOutline.MinimumPoint.X - titleOutline.MinimumPoint.X;
			double shiftY = vp.LabelOffset.Y;
			vp.LabelOffset = new XYZ(shiftX, shiftY, 0);
		}

		// Update viewport's title according to viewmodel
		private void UpdateViewportTitle(Viewport vp)
		{
			Logger.LogDebug($"{nameof(DetailsGrid)}.{nameof(UpdateViewportTitle)}");
			// Check wether template is selected, if not, do nothing.
			if (settingViewModel.SelTemplateViewTitle is not null)
			{
				ElementId selTemplateViewTitleId = settingViewModel.SelTemplateViewTitle.Id;
				// The helper may replace the id through ref.
				DetailSettingTools.HandleMissingViewportTitleDuringLotJob(activeDoc, settingViewModel, ref selTemplateViewTitleId);
				vp.ChangeTypeId(selTemplateViewTitleId);
			}
		}

		// Move viewport to top-left of grid
		private void MoveViewportToTopLeftPointOfGrid(int rowIndex, int colIndex, Viewport vp)
		{
			Logger.LogDebug($"{nameof(DetailsGrid)}.{nameof(MoveViewportToTopLeftPointOfGrid)}");
			// Get overall outline of current detail
			BoundingBoxXYZ outline = vp.get_BoundingBox(ownerSheet);
			double minX = outline.Min.X;
			double maxY = outline.Max.Y;
			XYZ vpTopLeft = new XYZ();
			vpTopLeft = new XYZ(minX, maxY, vpTopLeft.Z);
			// Get Top-left point of cell
			XYZ cellTopLeft = GetTopLeftPointOfCurrentCell(rowIndex, colIndex);
			// The move's Z is 0, which keeps the viewport in the sheet plane.
			ElementTransformUtils.MoveElement(activeDoc, vp.Id, new XYZ(cellTopLeft.X - vpTopLeft.X, cellTopLeft.Y - vpTopLeft.Y, vpTopLeft.Z));
		}

		// Get top-left point of Current call
		private XYZ GetTopLeftPointOfCurrentCell(int rowIndex, int colIndex)
		{
			Logger.LogDebug($"{nameof(DetailsGrid)}.{nameof(GetTopLeftPointOfCurrentCell)}");
			XYZ insertionPoint = this.insertionPoint;
			// With an insertion point of (1.0, 2.0), 0.5 ft columns and 0.25 ft rows, cell (row 1,
			// column 2) starts at (2.0, 1.75). This needs insertionPoint to be set.
			XYZ result = new XYZ(insertionPoint.X + colIndex * colWidthProperty, insertionPoint.Y - rowIndex * rowHeightProperty, insertionPoint.Z);
			return result;
		}

		// Get status of all cells
		private void GetStatusOfCells(int rows, int columns)
		{
			// Rebuilds occupancy from viewports already on the sheet. Every cell is cleared, then
			// marked Full if any viewport's box overlaps it. Cost is rows × columns × viewports.
			Logger.LogDebug($"{nameof(DetailsGrid)}.{nameof(GetStatusOfCells)}");

			int colIndex = 0;
			int rowIndex = 0;

			// Set status for cell at colIndex and rowIndex
			SetStatusOfCell(CellStatus.Empty, rowIndex, colIndex);
			// Set status for all cells
			CellStatus cellStatusFull = CellStatus.Full;
			// Set status for cell at colIndex and rowIndex
			if (rows - 1 == 0 && columns - 1 == 0)
			{
				foreach (Viewport vp in viewPorts)
				{
					// The first overlapping viewport is enough to mark the cell.
					if (IsViewportCellIntersecting(vp, rowIndex, colIndex))
					{
						matrixGrid[rowIndex, colIndex] = cellStatusFull;
						break;
					}
				}
			}
			else if (rows - 1 == 0)
			{
				// Set status for cells at colIndex and rowIndex to the max index of columns
				for (int i = colIndex; i <= columns - 1; i++)
				{
					foreach (Viewport vp in viewPorts)
					{
						if (IsViewportCellIntersecting(vp, 0, i))
						{
							matrixGrid[0, i] = cellStatusFull;
							break;
						}
					}
				}
			}
			// Set status for cells at colIndex and rowIndex to the max rows of index
			else if (columns - 1 == 0)
			{
				for (int i = rowIndex; i <= rows - 1; i++)
				{
					foreach (Viewport vp in viewPorts)
					{
						if (IsViewportCellIntersecting(vp, i, 0))
						{
							matrixGrid[i, 0] = cellStatusFull;
							break;
						}
					}
				}
			}
			else
			{
				// Set status for cells at colIndex and rowIndex to the max index of columns and rows
				for (int i = rowIndex; i <= rows - 1; i++)
				{
					for (int j = colIndex; j <= columns - 1; j++)
					{
						foreach (Viewport vp in viewPorts)
						{
							if (IsViewportCellIntersecting(vp, i, j))
							{
								matrixGrid[i, j] = cellStatusFull;
								break;
							}
						}
					}
				}
			}
		}

		// Determine if outline of viewport and current cell is intersecting
		private bool IsViewportCellIntersecting(Viewport vp, int rowIndex, int colIndex)
		{
			Logger.LogDebug($"{nameof(DetailsGrid)}.{nameof(IsViewportCellIntersecting)}");
			bool result = true;
			// Get outline of viewport
			BoundingBoxXYZ outline = vp.get_BoundingBox(ownerSheet);
			double minX1 = outline.Max.X;
			double infX1 = outline.Min.X;
			double minY1 = outline.Max.Y;
			double infY1 = outline.Min.Y;
			XYZ p0 = insertionPoint;
			// The cell runs from its left edge to one column width right, and from its top edge to
			// one row height down.
			double minX2 = p0.X + (colIndex + 1) * colWidthProperty;
			double infX2 = p0.X + colIndex * colWidthProperty;
			double minY2 = p0.Y - rowIndex * rowHeightProperty;
			double infY2 = p0.Y - (rowIndex + 1) * rowHeightProperty;
			// Determine whether they're intersecting
			if (Math.Round(minX1, ROUNDNUMBERS) <= Math.Round(infX2, ROUNDNUMBERS) || Math.Round(infX1, ROUNDNUMBERS) >= Math.Round(minX2, ROUNDNUMBERS))
				result = false;
			if (Math.Round(infY1, ROUNDNUMBERS) >= Math.Round(minY2, ROUNDNUMBERS) || Math.Round(minY1, ROUNDNUMBERS) <= Math.Round(infY2, ROUNDNUMBERS))
				result = false;
			return result;
		}

		// Constructor
		public DetailsGrid(Document activeDoc, ViewSheet sheet, DetailSettingsViewModel viewModel)
		{
			// activeDoc and ownerSheet must be assigned before the view model, because its setter
			// reads both.
			this.activeDoc = activeDoc;

			// Save sheet and viewmodel
			ownerSheet = sheet;
			SettingViewModelProperty = viewModel;

			// String of rows and cols
			string rows = viewModel.NoOfRows;
			string cols = viewModel.NoOfColumns;
			// Init grid
			matrixGrid = new CellStatus[(int)Math.Round(Conversions.ToDouble(rows) - 1) + 1, (int)Math.Round(Conversions.ToDouble(cols) - 1) + 1];
			// Only determine first cell situation, nothing to do with viewports.
			SetStatusOfCell(CellStatus.Empty, 0, 0);
			// Init viewports
			viewPorts = new List<Viewport>();
		}

		// Constructor
		public DetailsGrid(Document activeDoc, ViewSheet sheet, DetailSettingsViewModel viewModel, List<Viewport> viewPorts)
		{
			this.activeDoc = activeDoc;


			// Save sheet and viewmodel
			ownerSheet = sheet;
			SettingViewModelProperty = viewModel;

			// String of rows and cols
			string rows = viewModel.NoOfRows;
			string cols = viewModel.NoOfColumns;
			// Init grid
			matrixGrid = new CellStatus[(int)Math.Round(Conversions.ToDouble(rows) - 1) + 1, (int)Math.Round(Conversions.ToDouble(cols) - 1) + 1];
			// Save current view ports
			this.viewPorts = new List<Viewport>(viewPorts);

			// Determine matrix(cells) according to view ports
			GetStatusOfCells(Conversions.ToInteger(rows), Conversions.ToInteger(cols));
		}
	}
}
