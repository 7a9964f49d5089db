/*
 * Backs the linked-project editing panel. The constructor copies the paths and link name from the
 * current static edit session, opens the linked document, and creates a handler with an
 * ExternalEvent. Both commands only set the handler's request and raise that event, so the
 * document work runs later in the handler rather than inside the button click. If the session is
 * missing or the document fails to open, the session is cleared and no event is created, which
 * leaves both commands disabled.
 */
using System;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Revit.Helpers;
using System.Windows;
using System.Windows.Input;

namespace GarbeRen.Revit.EditLinkedProject.ViewModels
{
    public class EditLinkedProjectViewModel
    {
        private UIApplication _uiApp;
        public Autodesk.Revit.DB.Document _sourceDoc;
        /// <summary>
        /// Null when no session exists or the linked document failed to open.
        /// </summary>
        public Autodesk.Revit.DB.Document? _linkedDoc;
        /// <summary>
        /// Stays null when no session exists.
        /// </summary>
        public string? _sourceDocPath;
        public string _linkedDocPath;
        public string _linkName;
        private EditLinkedProjectHandler _handler;
        private ExternalEvent _externalEvent;

        public EditLinkedProjectViewModel(UIApplication uiApp, Autodesk.Revit.DB.Document sourceDoc)
        {
            _uiApp = uiApp;
            _sourceDoc = sourceDoc;

            GarbeRen.Revit.EditLinkedProject.Services.EditLinkedProjectSession.SessionInfo? session = GarbeRen.Revit.EditLinkedProject.Services.EditLinkedProjectSession.GetSession();
            if (session != null)
            {
                _sourceDocPath = session.SourceDocumentPath;
                _linkedDocPath = session.LinkedDocumentPath;
                _linkName = session.LinkName;
                _linkedDoc = ProjectTools.SafelyOpenDocument(uiApp, _linkedDocPath, isObjectInTriangle: false);
                // On this path _handler and _externalEvent stay null, so CanSaveAndClose and
                // CanClose return false.
                if (_linkedDoc == null)
                {
                    Logger.LogWarning($"{nameof(EditLinkedProjectViewModel)}: Failed to open linked document: {_linkedDocPath}");
                    MessageBox.Show(
                        $"Failed to open the linked project:{Environment.NewLine}{_linkedDocPath}{Environment.NewLine}{Environment.NewLine}" +
                        "Make sure the file still exists and is accessible — not moved, renamed, or already open in another session — then reload the link and try again.",
                        "Edit Linked Project",
                        MessageBoxButton.OK,
                        MessageBoxImage.Error);
                    GarbeRen.Revit.EditLinkedProject.Services.EditLinkedProjectSession.ClearSession();
                    return;
                }

                _handler = new EditLinkedProjectHandler { viewModel = this };
                _externalEvent = ExternalEvent.Create(_handler);
            }
            else
            {
                Logger.LogWarning($"{nameof(EditLinkedProjectViewModel)}: No edit session found");
                MessageBox.Show("No edit session found. Please try again.", "Edit Linked Project", MessageBoxButton.OK, MessageBoxImage.Warning);
                // Clearing an already-absent session leaves it null, and with no event created
                // both commands stay disabled.
                GarbeRen.Revit.EditLinkedProject.Services.EditLinkedProjectSession.ClearSession();
            }
        }

        /// <summary>
        /// A new RelayCommand is built on each property read, and its can-execute check reflects
        /// whether the event was created.
        /// </summary>
        public ICommand SaveAndCloseCommand => new RelayCommand(_ => OnSaveAndClose(), _ => CanSaveAndClose());

        private bool CanSaveAndClose() => _externalEvent != null;

        private void OnSaveAndClose()
        {
            Logger.LogDebug($"{nameof(EditLinkedProjectViewModel)}.{nameof(OnSaveAndClose)}");

            if (_externalEvent != null)
            {
                // The request is written before Raise so that the handler sees which action to run
                // when the event fires.
                _handler.request = EditLinkedProjectRequest.SaveAndClose;
                _externalEvent.Raise();
            }
        }

        public ICommand CloseCommand => new RelayCommand(_ => OnClose(), _ => CanClose());

        private bool CanClose() => _externalEvent != null;

        private void OnClose()
        {
            Logger.LogDebug($"{nameof(EditLinkedProjectViewModel)}.{nameof(OnClose)}");

            if (_externalEvent != null)
            {
                // Close Revit context of editing linked project without saving modifications
                _handler.request = EditLinkedProjectRequest.Close;
                _externalEvent.Raise();
            }
        }
    }
}
