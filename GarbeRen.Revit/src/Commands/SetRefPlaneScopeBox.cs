/*
 * Loops so the user can assign scope boxes to several reference planes one after another. Each
 * pass asks for a reference plane and then a scope box, and writes the scope box id into the
 * plane's "Scope Box" parameter. Each assignment runs in its own transaction and is committed
 * straight away, so earlier assignments stay in place when the loop stops. The loop ends when the
 * user cancels either pick or when any step throws.
 */
using System;
using System.Windows;

using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Electrical;
using Autodesk.Revit.UI;

using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Commands;

[Autodesk.Revit.Attributes.Transaction(Autodesk.Revit.Attributes.TransactionMode.Manual)]
[Autodesk.Revit.Attributes.Regeneration(Autodesk.Revit.Attributes.RegenerationOption.Manual)]
public class SetRefPlaneScopeBox : IExternalCommand
{
    public Autodesk.Revit.UI.Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
    {
        try
        {
            Logger.LogEvent("Utilities - Set Ref Plane Scope Box");

            var uiDoc = commandData.Application.ActiveUIDocument;
            var doc = uiDoc.Document;
            // selCancel marks a user cancel and selFail marks any other error, which is logged as
            // a warning; either flag stops the loop.
            var selCancel = false;
            var selFail = false;
            while (!selCancel && !selFail)
            {
                try
                {
                    var selFilter = new SelReferencePlaneFilter();
                    var selRef = uiDoc.Selection.PickObject(Autodesk.Revit.UI.Selection.ObjectType.Element, selFilter, "Select Reference Plane");

                    // The cast depends on SelReferencePlaneFilter letting only reference planes be
                    // picked.
                    var refPlane = (ReferencePlane)doc.GetElement(selRef);

                    try
                    {
                        var selFilterScopeBox = new SelScopeBoxFilter();
                        var selRefScopeBox = uiDoc.Selection.PickObject(Autodesk.Revit.UI.Selection.ObjectType.Element, selFilterScopeBox, "Select Scope Box");
                        var elemScopeBox = doc.GetElement(selRefScopeBox);

                        // Set Ref Plane
                        using (var trans = new Transaction(doc, "Assign Scope Box To Reference Plane"))
                        {
                            trans.Start();
                            // Uses the first parameter named "Scope Box", and setting it to the
                            // scope box's element id links the plane to that box.
                            refPlane.GetParameters("Scope Box")[0].Set(elemScopeBox.Id);
                            trans.Commit();
                        }
                    }
                    catch (Autodesk.Revit.Exceptions.OperationCanceledException)
                    {
                        // Cancelling the scope box pick ends the whole loop instead of going back
                        // to the plane pick.
                        selCancel = true;
                    }
                    catch (Exception ex)
                    {
                        selFail = true;
                        Logger.LogWarning(ex);
                    }
                }
                catch (Autodesk.Revit.Exceptions.OperationCanceledException)
                {
                    selCancel = true;
                }
                catch (Exception ex)
                {
                    selFail = true;
                    Logger.LogWarning(ex);
                }
            }
        }
        catch (Exception ex)
        {
            Logger.HandleAndLogCriticalException($"Unhandled exception In {nameof(SetRefPlaneScopeBox)}", ex);
            return Autodesk.Revit.UI.Result.Cancelled;
        }

        // Reached after a cancel and after a logged failure alike, so both report Succeeded.
        return Autodesk.Revit.UI.Result.Succeeded;
    }
}
