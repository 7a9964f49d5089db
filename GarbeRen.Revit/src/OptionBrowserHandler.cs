/*
 * Runs the option browser's pending request inside Revit's API context. The panel stores a request
 * value and its own reference on this handler, then raises the event. Execute rebuilds the
 * document state and an OptionBrowserService, and dispatches on the request to refresh, select,
 * show, edit or remove option tool entities. Removals ask for confirmation first and run inside
 * one Revit transaction. Whatever the outcome, the panel's WaitingForRevit flag is cleared at the
 * end.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Windows;
using GarbeRen.Revit.Views;

namespace GarbeRen.Revit;

public class OptionBrowserHandler : IExternalEventHandler
{
    /// <summary>
    /// Chooses the branch in Execute. The caller must set it, and vOptionBrowser, before raising
    /// the event, because both are read immediately.
    /// </summary>
    public OptionBrowserRequest request;
    public OptionBrowser vOptionBrowser;
    /// <summary>
    /// Only read for RemoveOptionTool. When true, the single selected option tool is removed from
    /// the selected elements only; otherwise every selected option tool is removed from all of its
    /// elements.
    /// </summary>
    public bool EditSelElemsOnly;
    public Document doc;
    public UIApplication uiapp;
    public UIDocument uidoc;
    public string lspecfile;

    public void Execute(UIApplication app)
    {
        Logger.LogInfo($"{"OptionBrowserHandler"}.{request.ToString()}");

        try
        {
            // The document, GarbeRen file path and service are rebuilt on each call, so every
            // request works against the currently active document.
            uiapp = app.ActiveUIDocument.Application;
            uidoc = app.ActiveUIDocument;
            doc = uidoc.Document;
            lspecfile = GarbeRenDefaults.GetGarbeRenXML(doc);
            var service = new OptionBrowserService(vOptionBrowser, doc, uiapp, uidoc, lspecfile);

            switch (request)
            {
                case OptionBrowserRequest.Refresh:
                    {
                        service.RefreshOptionBrowser();
                        break;
                    }
                // SetElementIds replaces Revit's current selection with the service's element ids
                // rather than adding to it.
                case OptionBrowserRequest.SelectElements:
                    {
                        // Select all the elements for the option browser item
                        uidoc.Selection.SetElementIds(service.GetSelectedElems());
                        break;
                    }
                case OptionBrowserRequest.ShowElements:
                    {
                        var selectedIds = service.GetSelectedElems();

                        // An empty id list means nothing remains to show, so a warning appears
                        // instead of calling ShowElements with no ids.
                        if (selectedIds.Count > 0)
                        {
                            uidoc.ShowElements(selectedIds);
                        }
                        else
                        {
                            MessageBox.Show(
                                "No valid elements to show. All selected elements may have been deleted from the document.",
                                "GarbeRen",
                                MessageBoxButton.OK,
                                MessageBoxImage.Warning);
                        }

                        break;
                    }
                case OptionBrowserRequest.EditOptionTool:
                    {
                        // GetSelElems, not GetSelectedElems, supplies the elements passed to
                        // EditOptionToolEntities.
                        var elems = service.GetSelElems();
                        service.EditOptionToolEntities(elems);
                        break;
                    }
                case OptionBrowserRequest.RemoveOptionTool:
                    {
                        if (EditSelElemsOnly)
                        {
                            // The prompt count comes from SelOptionToolElements, the same
                            // collection that is copied and removed below, so the number shown
                            // matches the elements affected.
                            var result = MessageBox.Show(
                                "Remove " + vOptionBrowser.SelOptionTool.TypeDisplay + " from (" + Conversions.ToString(vOptionBrowser.SelOptionToolElements.Count) + ") selected objects?",
                                "GarbeRen",
                                MessageBoxButton.YesNo,
                                MessageBoxImage.Question);

                            if (result == MessageBoxResult.Yes)
                            {
                                // Revit requires an open transaction to change the document. If
                                // RemoveOptionToolEntities throws, the transaction is disposed
                                // without Commit, its changes are rolled back, and the outer catch
                                // reports the error.
                                using (var transaction = new Autodesk.Revit.DB.Transaction(doc, "Remove Entity"))
                                {
                                    transaction.Start();
                                    var rEntity = vOptionBrowser.SelOptionTool;
                                    // ToList takes a snapshot, so the removal works on a fixed
                                    // list even if the panel's selection collection changes during
                                    // the call.
                                    var sel = vOptionBrowser.SelOptionToolElements.ToList();
                                    service.RemoveOptionToolEntities(rEntity, sel);
                                    transaction.Commit();
                                }

                                // The refresh runs only after Commit and outside the using block,
                                // so the browser reads the committed document.
                                service.RefreshOptionBrowser();
                            }

                        }
                        else
                        {
                            var result = MessageBox.Show(
                                "Remove (" + Conversions.ToString(vOptionBrowser.SelOptionTools.Count) + ") selected 'Option Tools' from project?",
                                "GarbeRen",
                                MessageBoxButton.YesNo,
                                MessageBoxImage.Question);

                            if (result == MessageBoxResult.Yes)
                            {
                                using (var transaction = new Autodesk.Revit.DB.Transaction(doc, "Remove Entity"))
                                {
                                    transaction.Start();

                                    // All selected tools are removed in one transaction, so a
                                    // failure on any tool rolls back the removals already done for
                                    // earlier ones.
                                    foreach (var rEntity in vOptionBrowser.SelOptionTools)
                                    {
                                        var sel = rEntity.Elems.ToList();
                                        service.RemoveOptionToolEntities(rEntity, sel);
                                    }

                                    transaction.Commit();
                                }

                                service.RefreshOptionBrowser();
                            }
                        }
                        break;
                    }
            }
        }
        catch (Exception ex)
        {
            ProjectData.SetProjectError(ex);
            var ex2 = ex;
            MessageBox.Show("An error occurred while executing the option browser. The error has been logged for further investigation.");
            Logger.LogCritical($"Error in {"OptionBrowserHandler"}.Execute", ex2);
            ProjectData.ClearProjectError();
        }
        // This sits after the try/catch, so the panel is released both after success and after a
        // logged failure.
        vOptionBrowser.WaitingForRevit = false;
    }

    public string GetName()
    {
        return null;
    }
}
