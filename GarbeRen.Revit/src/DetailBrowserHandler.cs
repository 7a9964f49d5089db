/*
 * Carries out detail-browser actions inside Revit's API context for a pair of documents: bubble
 * requests work on sourceDoc and detail requests on destinationDoc. Execute reads the
 * DetailBrowser window from ExtApp.thisApp and delegates most requests to its
 * DetailBrowserViewModel. The two edit requests select bubbles and open a modal EditDetailBubble
 * dialog. After OK, they assign the chosen detail and update the bubbles from viewports on
 * destinationDoc's detail sheets. At the end, the view model's WaitingForRevit flag is cleared,
 * including after a logged exception.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.UI;
using GarbeRen.Revit.ViewModels;
using GarbeRen.Revit.Views;
using System.Windows.Interop;
using GarbeRen.Logging;
using GarbeRen.Revit.ElementDao;
using GarbeRen.Revit.EntityDao;
using Microsoft.VisualBasic;

namespace GarbeRen.Revit
{
    public class DetailBrowserHandler : IExternalEventHandler
    {
        /// <summary>
        /// Set before the event is raised; Execute switches on it.
        /// </summary>
        public DetailBrowserRequest request;
        public Document sourceDoc;
        public Document destinationDoc;


        public DetailBrowserHandler(Document sourceDoc, Document destinationDoc)
        {
            this.sourceDoc = sourceDoc;
            this.destinationDoc = destinationDoc;
        }

        public void Execute(UIApplication app)
        {
            Logger.LogInfo($"{nameof(DetailBrowserHandler)}.{request}");

            var detailBrowser = ExtApp.thisApp.DetailBrowser;
            var detailBrowserViewModel = detailBrowser.DataContext as DetailBrowserViewModel;
            try
            {
                // Each request maps to one case; a value with no case falls through and only
                // resets WaitingForRevit.
                switch (request)
                {
                    case DetailBrowserRequest.SelectBubble:
                        {
                            detailBrowserViewModel.SelectBubbles(sourceDoc);
                            break;
                        }
                    // The show requests minimize the browser before showing elements; the select
                    // requests leave the window state unchanged.
                    case DetailBrowserRequest.ShowBubble:
                        {
                            detailBrowser.WindowState = System.Windows.WindowState.Minimized;
                            detailBrowserViewModel.ShowBubbles(sourceDoc);
                            break;
                        }
                    case DetailBrowserRequest.SelectDetail:
                        {
                            detailBrowserViewModel.SelectDetails(destinationDoc);
                            break;
                        }
                    case DetailBrowserRequest.ShowDetail:
                        {
                            detailBrowser.WindowState = System.Windows.WindowState.Minimized;
                            detailBrowserViewModel.ShowDetails(destinationDoc);
                            break;
                        }
                    case DetailBrowserRequest.EditBubbleWithinSelDetail:
                        {
                            EditBubblesWithinSelDetail(app, detailBrowserViewModel);
                            break;
                        }
                    case DetailBrowserRequest.RemoveBubbleWithinSelDetail:
                        {
                            detailBrowserViewModel.RemoveBubblesWithinSelDetails(sourceDoc);
                            break;
                        }
                    case DetailBrowserRequest.EditBubble:
                        {
                            EditBubbles(app, detailBrowserViewModel);
                            break;
                        }
                    case DetailBrowserRequest.RemoveBubble:
                        {
                            detailBrowserViewModel.RemoveSelBubbles(sourceDoc);
                            break;
                        }
                }
            }
            catch (Exception ex)
            {
                Logger.LogCritical($"Error in {nameof(DetailBrowserHandler)}.{nameof(Execute)}", ex);
            }

            detailBrowserViewModel.WaitingForRevit = false;
        }

        public string GetName()
        {
            return null;
        }

        /// <summary>
        /// Selects bubbles in sourceDoc, then opens the bubble editor modally over Revit.
        /// </summary>
        private void EditBubbles(UIApplication app, DetailBrowserViewModel detailBrowserViewModel)
        {
            Logger.LogDebug($"{nameof(DetailBrowserHandler)}.{nameof(EditBubbles)}");

            detailBrowserViewModel.SelectBubbles(sourceDoc);

            var editDetailBubbleViewModel = new EditDetailBubbleViewModel(sourceDoc);
            var editDetailBubble = new EditDetailBubble(editDetailBubbleViewModel);
            // Giving the WPF dialog Revit's main window handle as owner keeps it in front of Revit
            // while ShowDialog blocks.
            var wih = new WindowInteropHelper(editDetailBubble);
            wih.Owner = app.MainWindowHandle;
            // Only OK (true) assigns and updates; on cancel this method makes no document change
            // beyond the earlier selection.
            if (editDetailBubble.ShowDialog() == true)
            {
                editDetailBubbleViewModel.AssignDetailToBubbles();
                // Callouts changed in sourceDoc are updated from the viewports in
                // destinationDoc's detail sheets.
                UpdateBubbles(editDetailBubbleViewModel.SelBubbles.ToList());
                // Refreshes only the detail list, whereas the within-detail edit refreshes the
                // whole browser.
                detailBrowserViewModel.RefreshDetails();
            }
        }

        /// <summary>
        /// Reads sourceDoc's GarbeRen XML settings to find destinationDoc's existing detail sheets
        /// and their viewports, then updates the given bubbles in sourceDoc from those viewports.
        /// </summary>
        private void UpdateBubbles(List<AnnotationSymbol> bubbles)
        {
            Logger.LogDebug($"{nameof(DetailBrowserHandler)}.{nameof(UpdateBubbles)}");

            string sourceGarbeRenFile = GarbeRenDefaults.GetGarbeRenXML(sourceDoc);
            var detailSettingsViewModel = DetailSettingTools.GetDetailSettingsViewModel(sourceDoc, sourceGarbeRenFile);
            var detailSheets = DetailSettingTools.GetExistingDetailSheets(destinationDoc, detailSettingsViewModel);
            var viewPorts = DetailSettingTools.GetViewPortsInSheets(destinationDoc, detailSheets);
            // Assimilate merges the transactions made inside into one undo step in sourceDoc.
            using var destTrans = new TransactionGroup(sourceDoc, "Purge details");
            destTrans.Start();
            DetailSettingTools.UpdateDetailBubblesInformation(sourceDoc, bubbles, viewPorts);
            destTrans.Assimilate();
        }

        /// <summary>
        /// Same flow as EditBubbles, except the bubbles come from within the details selected in
        /// the browser and the whole browser is refreshed afterwards.
        /// </summary>
        private void EditBubblesWithinSelDetail(UIApplication app, DetailBrowserViewModel detailBrowserViewModel)
        {
            Logger.LogDebug($"{nameof(DetailBrowserHandler)}.{nameof(EditBubblesWithinSelDetail)}");

            detailBrowserViewModel.SelectBubblesWithinSelDetails(sourceDoc);

            var editDetailBubbleViewModel = new EditDetailBubbleViewModel(sourceDoc);
            var editDetailBubble = new EditDetailBubble(editDetailBubbleViewModel);
            var wih = new WindowInteropHelper(editDetailBubble);
            wih.Owner = app.MainWindowHandle;
            if (editDetailBubble.ShowDialog() == true)
            {
                editDetailBubbleViewModel.AssignDetailToBubbles();
                UpdateBubbles(editDetailBubbleViewModel.SelBubbles.ToList());
                detailBrowserViewModel.RefreshDetailBrowser();
            }
        }
    }
}
