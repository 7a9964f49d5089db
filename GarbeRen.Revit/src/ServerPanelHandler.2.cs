/*
 * Starts or stops the server by adding or removing ServerTools.OnIdle on Revit's Idling event, so
 * that it runs whenever Revit is idle. A start request with an unsaved active document only shows
 * a warning.
 */
using System;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.Logging;

namespace GarbeRen.Revit
{
    public class ServerPanelHandler : IExternalEventHandler
    {
        /// <summary>
        /// The StartServer branch always returns, so the StopServer check below is reached only for
        /// other request values.
        /// </summary>
        public ServerPanelRequest request;

        public ServerPanelHandler()
        {
        }
        
        public void Execute(UIApplication app)
        {
            Logger.LogInfo($"{nameof(ServerPanelHandler)}.{request.ToString()}");
            
            try
            {
                if (request == ServerPanelRequest.StartServer)
                    if (app.ActiveUIDocument != null && app.ActiveUIDocument.Document != null && string.IsNullOrEmpty(app.ActiveUIDocument.Document.PathName))
                    {
                        System.Windows.MessageBox.Show ("Active project must be a saved file in order to start server.",
                                                        "GarbeRen", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning);
                        return;
                    }
                else
                {
                    // Reached for StartServer when the active document is saved or absent; a
                    // missing application or panel only logs a warning and returns without
                    // subscribing.
                    if (ExtApp.thisApp == null)
                    {
                        Logger.LogWarning("ExtApp.thisApp is Nothing");
                        return;
                    }
                    if (ExtApp.thisApp.ServerPanel == null)
                    {
                        Logger.LogWarning("ExtApp.thisApp.ServerPanel is Nothing");
                        return;
                    }
                
                    ExtApp.thisApp.ServerPanel.IsOn = true;
                    app.Idling += ServerTools.OnIdle;
                    return;
                }
    
                // Removing the handler stops further idle callbacks; IsOn is not changed here.
                if (request == ServerPanelRequest.StopServer)
                    app.Idling -= ServerTools.OnIdle;
            }
            catch (Exception exc)
            {
                Logger.LogCritical($"Error in {nameof(ServerPanelHandler)}.Execute", exc);
            }
        }

        public string GetName()
        {
            return null;
        }
    }
}
