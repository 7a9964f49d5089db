/*
 * Carries out the option browser's pending request inside a Revit external event. Execute
 * re-captures the document context, builds an OptionBrowserService and dispatches on request. Both
 * removal paths ask for confirmation, run their deletions in one transaction, and then refresh the
 * browser. Errors are logged and reported in a message box. The view's WaitingForRevit flag is
 * cleared after the try block, whether the request succeeded or failed.
 */
using System;
using System.Windows;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Revit.Views;
using GarbeRen.Revit.Models;
using System.Collections.Generic;

namespace GarbeRen.Revit;

public class OptionBrowserHandler : IExternalEventHandler
{
    /// <summary>
    /// Must be set before the event is raised. ToString logs the enum member's name at entry.
    /// </summary>
    public OptionBrowserRequest request;
    public OptionBrowser vOptionBrowser;
    /// <summary>
    /// Selects which removal runs. True removes the selected option tool from its selected elements
    /// only. False removes every selected option tool from all of its elements.
    /// </summary>
    public bool EditSelElemsOnly;
    public Document doc;
    public UIApplication uiapp;
    public UIDocument uidoc;
    public string lspecfile;

    public OptionBrowserHandler() { }

    public void Execute(UIApplication app)
    {
        Logger.LogInfo($"{nameof(OptionBrowserHandler)}.{request.ToString()}");

        try
        {
            // The application, UI document and document are re-captured on every request rather
            // than kept from an earlier run.
            uiapp = app.ActiveUIDocument.Application;
            uidoc = app.ActiveUIDocument;
            doc = uidoc.Document;

            // The GarbeRen XML path is re-read on every request, so a switch of active document is
            // picked up.
            lspecfile = GarbeRenDefaults.GetGarbeRenXML(doc);

            OptionBrowserService service = new OptionBrowserService(vOptionBrowser, doc, uiapp, uidoc, lspecfile);

            switch (request)
            {
                case OptionBrowserRequest.Refresh:
                    service.RefreshOptionBrowser();
                    break;
                case OptionBrowserRequest.SelectElements:
                    // Replaces Revit's current selection with the ids returned by
                    // GetSelectedElems.
                    uidoc.Selection.SetElementIds(service.GetSelectedElems());
                    break;
                case OptionBrowserRequest.ShowElements:
                    List<ElementId> elemIds = service.GetSelectedElems();
                    // An empty list gets a warning instead of a call to ShowElements.
                    if (elemIds.Count > 0)
                        uidoc.ShowElements(elemIds);
                    else
                        MessageBox.Show("No valid elements to show. All selected elements may have been deleted from the document.",
                            "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                    break;
                case OptionBrowserRequest.EditOptionTool:
                    // No transaction is opened here; EditOptionToolEntities receives the elements
                    // returned by GetSelElems.
                    List<Element> editElements = service.GetSelElems();
                    service.EditOptionToolEntities(editElements);
                    break;
                case OptionBrowserRequest.RemoveOptionTool:
                    if (EditSelElemsOnly)
                    {
                        if (MessageBox.Show("Remove " + vOptionBrowser.SelOptionTool.TypeDisplay + " from ("
                            + vOptionBrowser.SelOptionToolElements.Count + ") selected objects?",
                            "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                        {
                            // All deletions in this branch go into one transaction named Remove
                            // Entity, so they form one undo step. If an exception occurs before
                            // Commit, disposing the uncommitted transaction rolls it back.
                            using (Transaction trans = new Transaction(doc, "Remove Entity"))
                            {
                                trans.Start();
                                var selOptionTool = vOptionBrowser.SelOptionTool;
                                // ToList takes a snapshot of the selected elements before removal
                                // starts.
                                var elementsToRemove = vOptionBrowser.SelOptionToolElements.ToList();
                                service.RemoveOptionToolEntities(selOptionTool, elementsToRemove);
                                trans.Commit();
                            }
                            // Refresh browser
                            service.RefreshOptionBrowser();
                        }
                    }
                    else
                    {
                        if (MessageBox.Show("Remove (" + vOptionBrowser.SelOptionTools.Count
                            + ") selected 'Option Tools' from project?",
                            "GarbeRen", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                        {
                            using (Transaction trans = new Transaction(doc, "Remove Entity"))
                            {
                                trans.Start();
                                // Each selected option tool is removed from all of its own
                                // elements inside the single transaction opened above.
                                foreach (var ot in vOptionBrowser.SelOptionTools)
                                {
                                    var elementsToRemove = ot.Elems.ToList();
                                    service.RemoveOptionToolEntities(ot, elementsToRemove);
                                }
                                trans.Commit();
                            }
                            // Refresh browser
                            service.RefreshOptionBrowser();
                        }
                    }
                    break;
            }
        }
        catch (Exception ex)
        {
            Exception e = ex;
            MessageBox.Show("An error occurred while executing the option browser. The error has been logged for further investigation.");
            Logger.LogCritical($"Error in {nameof(OptionBrowserHandler)}.{nameof(Execute)}", e);
        }

        // Runs after the try/catch, so vOptionBrowser must be set before the event fires, even for
        // requests that fail.
        vOptionBrowser.WaitingForRevit = false;
    }

    public string GetName() => null;
}
