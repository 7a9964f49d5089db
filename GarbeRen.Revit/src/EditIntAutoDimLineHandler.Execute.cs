using System;
using System.Collections.Generic;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;

namespace GarbeRen.Revit;

public partial class EditIntAutoDimLineHandler
{
    /// <summary>
    /// Runs the one request the EditIntAutoDimLine window set before raising the event: saving,
    /// closing, picking the offset line or another dimension line, dropping the offset line or
    /// removing the line's data, and refreshing the labels. Whatever happens, the window stops
    /// waiting on Revit afterwards.
    /// </summary>
    public void Execute(UIApplication app)
    {
        Logger.LogInfo(nameof(EditIntAutoDimLineHandler) + "." + request);
        UIDocument uidoc = app.ActiveUIDocument;
        Document doc = uidoc.Document;
        EditIntAutoDimLine window = ExtApp.thisApp.EditIntAutoDimLine;
        try
        {
            switch (request)
            {
                case EditIntAutoDimLineRequest.RefreshLabels:
                    RefreshLabels(doc);
                    break;
                case EditIntAutoDimLineRequest.Save:
                    SaveOption(uidoc);
                    break;
                case EditIntAutoDimLineRequest.Close:
                    window.WaitingForRevit = false;
                    window.Close();
                    break;
                case EditIntAutoDimLineRequest.SaveAndClose:
                    SaveOption(uidoc);
                    window.WaitingForRevit = false;
                    window.Close();
                    break;
                case EditIntAutoDimLineRequest.SelectOffsetLine:
                    {
                        // The offset line is only recorded on the edited line; Save stores it.
                        Element offsetLine = PickLine(uidoc, window, "Select Offset Line");
                        if (offsetLine != null && offsetLine.Id != window.IntAutoDimLine.DimensionLineId)
                            window.IntAutoDimLine.OffsetLineId = offsetLine.Id;
                        break;
                    }
                case EditIntAutoDimLineRequest.RemoveOffsetLine:
                    window.IntAutoDimLine.OffsetLineId = ElementId.InvalidElementId;
                    break;
                case EditIntAutoDimLineRequest.RemoveAll:
                    // The line loses its interior auto-dimension data, so there is nothing left to
                    // edit and the window closes.
                    AutoDimTools.SaveIntAutoDimLine(doc, window.IntAutoDimLine, window.OriginalIntAutoDimLine, true);
                    RefreshLabels(doc);
                    window.RedXClose = false;
                    window.WaitingForRevit = false;
                    window.Close();
                    break;
                case EditIntAutoDimLineRequest.SelectDimensionLine:
                    SelectDimensionLine(uidoc, window);
                    break;
            }
        }
        catch (Exception ex)
        {
            Logger.LogCritical("Error in " + nameof(EditIntAutoDimLineHandler) + ".Execute", ex);
        }
        if (ExtApp.thisApp.EditIntAutoDimLine != null)
            ExtApp.thisApp.EditIntAutoDimLine.WaitingForRevit = false;
    }

    /// <summary>
    /// Loads another reference line into the window, after offering to save unsaved changes. A
    /// cancelled pick keeps the current line.
    /// </summary>
    private void SelectDimensionLine(UIDocument uidoc, EditIntAutoDimLine window)
    {
        Logger.LogDebug($"{nameof(EditIntAutoDimLineHandler)}.{nameof(SelectDimensionLine)}");
        Document doc = uidoc.Document;
        if (window.IsDirty
            && MessageBox.Show("Save changes to Interior Dimension Line?", "Save?", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
            SaveOption(uidoc, false);

        Element line = PickLine(uidoc, window, "Select Detail Line");
        if (line != null)
        {
            window.IntAutoDimLine = AutoDimTools.GetIntAutoDimLine(line, true);
            window.OriginalIntAutoDimLine = AutoDimTools.GetIntAutoDimLine(line, false);
            foreach (EnumModel orientation in window.ExteriorOrientations)
            {
                if (orientation.Value == (int)window.IntAutoDimLine.ExteriorOrientation)
                {
                    window.SelExteriorOrientation = orientation;
                    break;
                }
            }
        }
        RefreshLabels(doc);
    }

    /// <summary>
    /// Hides the window while the user picks a detail line or spline and selects the pick. Null
    /// when the pick is cancelled.
    /// </summary>
    private static Element PickLine(UIDocument uidoc, Window window, string prompt)
    {
        window.Visibility = Visibility.Collapsed;
        try
        {
            Reference picked = uidoc.Selection.PickObject(ObjectType.Element, new SelIntDimRefLineFilter(), prompt);
            Element line = uidoc.Document.GetElement(picked);
            uidoc.Selection.SetElementIds(new List<ElementId> { line.Id });
            return line;
        }
        catch (Autodesk.Revit.Exceptions.OperationCanceledException)
        {
            return null;
        }
        finally
        {
            window.Visibility = Visibility.Visible;
        }
    }
}
