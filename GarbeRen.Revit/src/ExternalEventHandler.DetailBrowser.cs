/*
 * Runs detail browser requests inside Revit. Execute takes the DetailBrowser window and its view
 * model from ExtApp.thisApp and passes each request to view model methods, using sourceDoc for
 * bubble actions and destinationDoc for detail actions. The two edit requests select bubbles, open
 * an EditDetailBubble dialog owned by the Revit main window and, on OK, assign details and update
 * bubble data from the viewports on the destination document's detail sheets. WaitingForRevit is
 * reset after the switch, including when the catch handled an exception.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using System;
using System.Collections.Generic;
using System.Linq;
using GarbeRen.Common;
using System.Windows.Interop;
using GarbeRen.Revit.ViewModels;
using System.Windows;

namespace GarbeRen.Revit
{
    public class DetailBrowserHandler : IExternalEventHandler
    {
        /// <summary>
        /// The two documents are fixed when the handler is constructed and can be different
        /// documents.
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
            Logger.LogInfo($"{nameof(DetailBrowserHandler)}.{request.ToString()}");
            DetailBrowser detailBrowser = ExtApp.thisApp.DetailBrowser;
            DetailBrowserViewModel detailBrowserViewModel = detailBrowser.DataContext as DetailBrowserViewModel;

            try
            {
                // A request that no case matches does nothing except reset WaitingForRevit.
                switch (request)
                {
                    case DetailBrowserRequest.SelectBubble:
                        {
                            detailBrowserViewModel.SelectBubbles(sourceDoc);
                            break;
                        }
                    case DetailBrowserRequest.ShowBubble:
                        {
                            // The browser window is minimized before elements are shown; it is not
                            // restored here.
                            detailBrowser.WindowState = WindowState.Minimized;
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
                            detailBrowser.WindowState = WindowState.Minimized;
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
                Logger.LogCritical($"Error in {nameof(DetailBrowserHandler)}.Execute", ex);
            }
            detailBrowserViewModel.WaitingForRevit = false;
        }

        public string GetName()
        {
            return null;
        }

        /// <summary>
        /// Differs from EditBubblesWithinSelDetail only in which bubbles are selected first and
        /// which refresh runs afterwards.
        /// </summary>
        private void EditBubbles(UIApplication app, DetailBrowserViewModel detailBrowserViewModel)
        {
            Logger.LogDebug($"{nameof(DetailBrowserHandler)}.{nameof(EditBubbles)}", null);
            detailBrowserViewModel.SelectBubbles(sourceDoc);

            var editDetailBubbleViewModel = new EditDetailBubbleViewModel(sourceDoc);

            EditDetailBubble editDetail = new EditDetailBubble(editDetailBubbleViewModel);
            WindowInteropHelper windowInteropHelper = new WindowInteropHelper(editDetail);
            // Making Revit's main window the owner keeps the modal dialog attached to Revit rather
            // than appearing as a separate top-level window.
            windowInteropHelper.Owner = app.MainWindowHandle;
            if (editDetail.ShowDialog() == true)
            {
                // Only an OK result writes changes; cancelling the dialog leaves both documents
                // and the browser unchanged.
                editDetailBubbleViewModel.AssignDetailToBubbles();

                UpdateBubbles(editDetailBubbleViewModel.SelBubbles.ToList());

                detailBrowserViewModel.RefreshDetails();
            }
        }

        /// <summary>
        /// Updates the given bubbles in sourceDoc using viewports collected from destinationDoc's
        /// existing detail sheets.
        /// </summary>
        private void UpdateBubbles(List<AnnotationSymbol> bubbles) 
        {     
            Logger.LogDebug($"{nameof(DetailBrowserHandler)}.{nameof(UpdateBubbles)}", null);
            string lspecFile = GarbeRenDefaults.GetGarbeRenXML(sourceDoc);
            DetailSettingsViewModel settingsViewModel = DetailSettingTools.GetDetailSettingsViewModel(sourceDoc, lspecFile, null, false);
            // Sheets and viewports come from destinationDoc, using settings read from sourceDoc's
            // GarbeRen file. They are gathered before the group starts.
            List<ViewSheet> existingDetailSheets = DetailSettingTools.GetExistingDetailSheets(destinationDoc, settingsViewModel);
            List<Viewport> viewport = DetailSettingTools.GetViewPortsInSheets(destinationDoc, existingDetailSheets, null);
            // Assimilate merges the transactions started inside UpdateDetailBubblesInformation
            // into one undo step; if that call throws, Assimilate is skipped and the exception
            // reaches Execute's catch.
            using (TransactionGroup transGroupBubbles = new TransactionGroup(sourceDoc, "Purge details"))
            {
                transGroupBubbles.Start();
                DetailSettingTools.UpdateDetailBubblesInformation(sourceDoc, bubbles, viewport);
                transGroupBubbles.Assimilate();
            }
        }
        /// <summary>
        /// Same flow as EditBubbles, but starts from the bubbles inside the selected details and
        /// refreshes the whole browser afterwards.
        /// </summary>
        private void EditBubblesWithinSelDetail(UIApplication app, DetailBrowserViewModel detailBrowserViewModel)
        {
            Logger.LogDebug($"{nameof(DetailBrowserHandler)}.{nameof(EditBubblesWithinSelDetail)}", null);
            detailBrowserViewModel.SelectBubblesWithinSelDetails(sourceDoc);

            var editDetailBubbleViewModel = new EditDetailBubbleViewModel(sourceDoc);

            EditDetailBubble editDetail = new EditDetailBubble(editDetailBubbleViewModel);
            WindowInteropHelper windowInteropHelper = new WindowInteropHelper(editDetail);
            windowInteropHelper.Owner = app.MainWindowHandle;
            if (editDetail.ShowDialog() == true)
            {
                editDetailBubbleViewModel.AssignDetailToBubbles();

                UpdateBubbles(editDetailBubbleViewModel.SelBubbles.ToList());

                detailBrowserViewModel.RefreshDetailBrowser();
            }
        }
    }
}
