/*
 * Runs edit-linked-project requests inside Revit's API context. A caller sets request and
 * viewModel, then raises the external event. Execute passes the view model to the service to
 * finish the session, with or without saving, and logs any exception as critical instead of
 * letting it propagate.
 */
using GarbeRen.Revit.EditLinkedProject.Services;
using GarbeRen.Revit.EditLinkedProject.ViewModels;

namespace GarbeRen.Revit;

public class EditLinkedProjectHandler : IExternalEventHandler
{
    public EditLinkedProjectRequest request;
    public EditLinkedProjectViewModel viewModel;

    private readonly EditLinkedProjectService _service = new();

    #region Interface Implementations
    public void Execute(UIApplication app)
    {
        Logger.LogInfo($"{nameof(EditLinkedProjectHandler)}.{request.ToString()}");

        try
        {
            // Request values other than these two cases only produce the log line.
            switch (request)
            {
                case EditLinkedProjectRequest.SaveAndClose:
                    _service.FinishSession(app, viewModel, save: true);
                    break;

                case EditLinkedProjectRequest.Close:
                    _service.FinishSession(app, viewModel, save: false);
                    break;
            }
        }

        catch (Exception ex)
        { Logger.LogCritical($"Error in {nameof(EditLinkedProjectHandler)}.Execute", ex); }
    }

    public string GetName() => nameof(EditLinkedProjectHandler);
    #endregion
}
