/*
 * Opens the link manager window from inside a Revit external event. The form is built for the
 * active document, given references back to this handler and its event, and then filled step by
 * step while the progress dialog reports 20, 40, 60, 80 and 100 percent. APS hubs are fetched only
 * when AuthLabel reads Logout. After a fixed two-second pause, the progress dialog is closed and
 * the form is shown modally, owned by Revit's main window. Any exception is logged.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Interop;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.Views;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit;

public class LinkManagerHandler : IExternalEventHandler
{
    public ProgressBarDialog pg;
    public string UserInfo;
    /// <summary>
    /// Execute only reads this value, comparing it with Logout to decide whether hubs are fetched.
    /// </summary>
    public string AuthLabel;
    /// <summary>
    /// Assigned only when AuthLabel is Logout; otherwise it keeps its earlier value.
    /// </summary>
    public List<APSHub> APSHubs;
    public ExternalEvent exEvent;

    public LinkManagerHandler(ProgressBarDialog _pg) => this.pg = _pg;

    public void Execute(UIApplication app)
    {
        Logger.LogInfo($"{nameof(LinkManagerHandler)}");

        try
        {
            // Create & launch the form
            LinkManager formLinkManager = new LinkManager(app.ActiveUIDocument.Document, app);
            formLinkManager.handler = this;
            formLinkManager.exEvent = this.exEvent;

            // Get user account info
            formLinkManager.SetUserInformation();
            pg.Update(20, "Getting User Information");

            // Set the authentication button label
            formLinkManager.SetAuthenticationButtonLabel();
            pg.Update(40, "Verifying Login");

            // Get APS Hubs, if user is already logged into Autodesk
            if (Operators.CompareString(AuthLabel, "Logout", false) == 0)
            {
                APSHubs = APSTools.GetAPSHubs();
                pg.Update(60, "Getting APS Hubs");
            }

            // Refresh Full Paths of Linked Files 
            formLinkManager.RefreshAllPaths();
            pg.Update(80, "Refreshing Paths");

            // Refresh Link Visibility from File
            formLinkManager.RefreshAllVisibility();
            pg.Update(100, "Refreshing Visibility");

            // Pause for 2 seconds and then launch form
            System.Threading.Thread.Sleep(2000);
            var helper = new WindowInteropHelper(formLinkManager);
            // Setting the owner to Revit's main window handle parents the WPF window to Revit
            // while it is shown modally.
            helper.Owner = app.MainWindowHandle;
            pg.Close();
            formLinkManager.ShowDialog();
        }
        catch (Exception ex)
        {
            Exception ex2 = ex;

            Logger.LogCritical($"Error in {nameof(LinkManagerHandler)}.{nameof(Execute)}", ex2);
        }
    }

    public string GetName() => null;
}
