/*
 * Backs the options bar during an edit. The constructor reads the paths and link name from the
 * session, opens the linked file, and creates an ExternalEvent whose handler holds this view
 * model. Each command only records a request on the handler and raises the event, so the work runs
 * later when Revit calls the handler. If there is no session, or the file cannot be opened, the
 * session is cleared and no event is created, which disables both commands.
 */
using System.Windows;
using System.Windows.Input;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit.EditLinkedProject.Services;
using GarbeRen.Revit.Helpers;

namespace GarbeRen.Revit.EditLinkedProject.ViewModels;

public class EditLinkedProjectViewModel
{
    private UIApplication _uiApp;
    public Document _sourceDoc;
    /// <summary>
    /// Public so that the service's FinishSession can read the linked document, the source path and
    /// the link name.
    /// </summary>
    public Document _linkedDoc;
    public string _sourceDocPath;
    public string _linkedDocPath;
    public string _linkName;

    private EditLinkedProjectHandler _handler;
    private ExternalEvent _externalEvent;

    public EditLinkedProjectViewModel(UIApplication uiApp, Document sourceDoc)
    {
        _uiApp = uiApp;
        _sourceDoc = sourceDoc;

        // Load session info
        var session = EditLinkedProjectSession.GetSession();
        if (session != null)
        {
            _sourceDocPath = session.SourceDocumentPath;
            _linkedDocPath = session.LinkedDocumentPath;
            _linkName = session.LinkName;

            // Open the linked document for editing
            _linkedDoc = ProjectTools.SafelyOpenDocument(uiApp, _linkedDocPath, false);
            if (_linkedDoc == null)
            {
                Logger.LogWarning($"{nameof(EditLinkedProjectViewModel)}: Failed to open linked document: {_linkedDocPath}");
                MessageBox.Show(
                    $"Failed to open the linked project:{System.Environment.NewLine}{_linkedDocPath}{System.Environment.NewLine}{System.Environment.NewLine}" +
                    "Make sure the file still exists and is accessible — not moved, renamed, or already open in another session — then reload the link and try again.",
                    "Edit Linked Project",
                    MessageBoxButton.OK,
                    MessageBoxImage.Error);
                EditLinkedProjectSession.ClearSession();
            }
            else
            {
                // The handler gets a back reference to this view model. The event exists only on
                // this success path, and that is what CanSaveAndClose and CanClose test.
                _handler = new EditLinkedProjectHandler { viewModel = this };
                _externalEvent = ExternalEvent.Create(_handler);
            }
        }
        else
        {
            Logger.LogWarning($"{nameof(EditLinkedProjectViewModel)}: No edit session found");
            MessageBox.Show("No edit session found. Please try again.",
                "Edit Linked Project",
                MessageBoxButton.OK,
                MessageBoxImage.Warning);
            EditLinkedProjectSession.ClearSession();
        }
    }

    /// <summary>
    /// A new RelayCommand is built each time the property is read; whether it can execute follows
    /// CanSaveAndClose.
    /// </summary>
    public ICommand SaveAndCloseCommand => new RelayCommand(
        _ => OnSaveAndClose(),
        _ => CanSaveAndClose());

    private bool CanSaveAndClose()
    {
        return _externalEvent != null;
    }

    private void OnSaveAndClose()
    {
        Logger.LogDebug($"{nameof(EditLinkedProjectViewModel)}.{nameof(OnSaveAndClose)}");
        if (_externalEvent != null)
        {
            // The request is set before Raise so the handler can tell save-and-close apart from
            // close when Revit runs it.
            _handler.request = EditLinkedProjectRequest.SaveAndClose;
            _externalEvent.Raise();
        }
    }

    public ICommand CloseCommand => new RelayCommand(
        _ => OnClose(),
        _ => CanClose());

    private bool CanClose()
    {
        return _externalEvent != null;
    }

    private void OnClose()
    {
        Logger.LogDebug($"{nameof(EditLinkedProjectViewModel)}.{nameof(OnClose)}");
        if (_externalEvent != null)
        {
            // With this request, the handler is asked to close without saving.
            _handler.request = EditLinkedProjectRequest.Close;
            _externalEvent.Raise();
        }
    }
}
