/*
 * Runs actions for the EditDetailBubble window from Revit's API context. Save assigns the chosen
 * detail to the selected bubbles, Close closes the window, and PickAnotherBubble lets the user
 * pick bubbles in Revit. The window comes from ExtApp.thisApp, and its DataContext is used as the
 * EditDetailBubbleViewModel.
 */
using System;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit.ViewModels;
using GarbeRen.Logging;
using Microsoft.VisualBasic;

namespace GarbeRen.Revit
{
    public class EditDetailBubbleHandler : IExternalEventHandler
    {
        public EditDetailBubbleRequest request;


        public EditDetailBubbleHandler()
        {
        }

        public void Execute(UIApplication app)
        {
            Logger.LogInfo($"{nameof(EditDetailBubbleHandler)}.{request}");
            var uidoc = app.ActiveUIDocument;
            var doc = uidoc.Document;

            var editDetailBubble = ExtApp.thisApp.EditDetailBubble;
            var editDetailBubbleViewModel = editDetailBubble.DataContext as EditDetailBubbleViewModel;
            try
            {
                switch (request)
                {
                    case EditDetailBubbleRequest.Save:
                        {
                            editDetailBubbleViewModel.AssignDetailToBubbles();
                            break;
                        }
                    case EditDetailBubbleRequest.Close:
                        {
                            editDetailBubble.Close();
                            break;
                        }
                    case EditDetailBubbleRequest.PickAnotherBubble:
                        {
                            // The window is hidden while the user picks in Revit; the finally
                            // block makes it visible again even if the pick throws, such as on
                            // cancel.
                            editDetailBubble.Visibility = System.Windows.Visibility.Hidden;
                            try
                            {
                                editDetailBubbleViewModel.SetSelBubblesPropertyUsingSelection(true, true);
                            }
                            finally
                            {
                                editDetailBubble.Visibility = System.Windows.Visibility.Visible;
                            }
                            break;
                        }
                }
            }
            catch (Exception ex)
            {
                Logger.LogCritical($"Error in {nameof(EditDetailBubbleHandler)}.{nameof(Execute)}", ex);
            }

            // The flag is reset only while ExtApp.thisApp still holds an EditDetailBubble window;
            // the view model captured at the start is the one that gets reset.
            if (ExtApp.thisApp.EditDetailBubble != null)
                editDetailBubbleViewModel.WaitingForRevit = false;
        }

        public string GetName()
        {
            return null;
        }
    }
}
