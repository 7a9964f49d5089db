/*
 * Starts or stops a server by hooking or unhooking ServerTools.OnIdle on Revit's Idling event, as
 * chosen by the request field when Revit calls Execute. Starting needs a saved active project and
 * an existing server panel, whose IsOn flag is then set.
 */
using GarbeRen.Utility.Server;
using Autodesk.Revit.UI.Events;

namespace GarbeRen.Revit;

public class ServerPanelHandler : IExternalEventHandler {
    public ServerPanelRequest request;

    public void Execute(UIApplication app) {
        Logger.LogInfo($"{nameof(ServerPanelHandler)}.{request.ToString()}", null);
        try {
            if (request == ServerPanelRequest.StartServer) {
                // An unsaved project has an empty PathName, so the start is refused with a
                // warning; with no active document the check passes and the start goes ahead.
                if (app.ActiveUIDocument != null && app.ActiveUIDocument.Document != null && string.IsNullOrEmpty(app.ActiveUIDocument.Document.PathName))
                    MessageBox.Show("Active project must be a saved file in order to start server.", "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                else {
                    if (ExtApp.thisApp == null) {
                        Logger.LogWarning("ExtApp.thisApp is Nothing");
                        return;
                    }

                    if (ExtApp.thisApp.ServerPanel == null) {
                        Logger.LogWarning("ExtApp.thisApp.ServerPanel is Nothing");
                        return;
                    }

                    ExtApp.thisApp.ServerPanel.IsOn = true;
                    // OnIdle then runs on each Revit idle cycle until a StopServer request unhooks
                    // it.
                    app.Idling += ServerTools.OnIdle;
                }
            }
            else if (request == ServerPanelRequest.StopServer)
                app.Idling -= ServerTools.OnIdle;
        }
        catch (Exception ex) {
            // Errors are logged and not rethrown, so control returns to Revit normally.
            Logger.LogCritical($"Error in {nameof(ServerPanelHandler)}.Execute", ex);
        }
    }

    public string GetName() {
        return null;
    }
}
