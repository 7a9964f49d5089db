/*
 * Runs the linked-project edit session's end on Revit's main thread, using the request and view
 * model assigned to the public fields before the external event is raised. SaveAndClose and Close
 * both go to the service's FinishSession, differing only in whether changes are saved; any other
 * request is only logged. Exceptions are logged as critical instead of reaching Revit.
 */
using System;
using Autodesk.Revit.UI;
using GarbeRen.Revit.EditLinkedProject.Services;

namespace GarbeRen.Revit
{
    public class EditLinkedProjectHandler : IExternalEventHandler
    {
        public EditLinkedProjectRequest request;
        public GarbeRen.Revit.EditLinkedProject.ViewModels.EditLinkedProjectViewModel viewModel;

        private readonly EditLinkedProjectService _service;

        /// <summary>
        /// Initializes a new instance of the <see cref="EditLinkedProjectHandler"/> class.
        /// </summary>
        public EditLinkedProjectHandler()
        {
            _service = new EditLinkedProjectService();
        }

        /// <summary>
        /// Executes the external event in the Revit main thread
        /// </summary>
        public void Execute(UIApplication app)
        {
            Logger.LogInfo($"{nameof(EditLinkedProjectHandler)}.{request.ToString()}");
            try
            {
                // The request value picks the saveChanges flag; viewModel is passed through to the
                // service as it stands.
                switch (request)
                {
                    case EditLinkedProjectRequest.SaveAndClose:
                        _service.FinishSession(app, viewModel, saveChanges: true);
                        break;
                    case EditLinkedProjectRequest.Close:
                        _service.FinishSession(app, viewModel, saveChanges: false);
                        break;
                }
            }
            catch (Exception ex)
            {
                Logger.LogCritical($"Error in {nameof(EditLinkedProjectHandler)}.Execute", ex);
            }
        }

        /// <summary>
        /// Returns the name of the handler
        /// </summary>
        public string GetName()
        {
            return nameof(EditLinkedProjectHandler);
        }
    }
}
