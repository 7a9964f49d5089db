/*
 * Runs requests from the edit bubble window inside Revit's API context, taking the window and its
 * view model from ExtApp.thisApp on each call. The caller sets request before raising the event.
 * Execute dispatches on it, logs any exception instead of rethrowing it, and then clears the view
 * model's waiting flag.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.Exceptions;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.Views;
using System;
using GarbeRen.Common;
using GarbeRen.DataIsolation.DIModels;
using GarbeRen.Revit.ViewModels;
using System.Windows;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Handles Save, Close and PickAnotherBubble from the edit bubble window held by
    /// ExtApp.thisApp.
    /// </summary>
    public class EditDetailBubbleHandler : IExternalEventHandler
    {
        /// <summary>
        /// Set by the caller before each raise. Any value other than Save, Close or
        /// PickAnotherBubble falls through the switch with no action.
        /// </summary>
        public EditDetailBubbleRequest request;

        public EditDetailBubbleHandler()
        { }

        public void Execute(UIApplication app)
        {
            Logger.LogInfo($"{nameof(EditDetailBubbleHandler)}.{request.ToString()}");

            UIDocument uidoc = app.ActiveUIDocument;
            Document doc = uidoc.Document;
            EditDetailBubble editDetailBubble = ExtApp.thisApp.EditDetailBubble;
            EditDetailBubbleViewModel editDetailBubbleViewModel = editDetailBubble.DataContext as EditDetailBubbleViewModel;

            try
            {
                switch (request)
                {
                    case EditDetailBubbleRequest.Save:
                        {
                            // Writes the chosen detail to the bubbles but leaves the window open.
                            // Unlike the browser's edit flow, it does not go on to update bubble
                            // information from detail sheets.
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
                            // The window is collapsed while the user picks in the model and shown
                            // again once the pick returns.
                            editDetailBubble.Visibility = Visibility.Collapsed;
                            // The finally makes the window visible again even if the pick throws.
                            // The exception then reaches the outer catch and is logged.
                            try
                            {
                                editDetailBubbleViewModel.SetSelBubblesPropertyUsingSelection(true, true);
                            }
                            finally
                            {
                                editDetailBubble.Visibility = Visibility.Visible;
                            }

                            break;
                        }
                }
            }

            catch (Exception ex)
            {
                // The error is logged rather than rethrown, so the flag reset below still runs.
                Logger.LogCritical($"Error in {nameof(EditDetailBubbleHandler)}.Execute", ex);
            }
            // The waiting flag is reset only while ExtApp.thisApp still holds the window.
            if (ExtApp.thisApp.EditDetailBubble != null)
            {
                editDetailBubbleViewModel.WaitingForRevit = false;
            }
        }

        // Name of this External Events Handler class.
        public string GetName()
        { return null; }
    }
}
