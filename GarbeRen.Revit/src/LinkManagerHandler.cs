/*
 * Opens the link manager dialog from Revit's external-event context. It moves a progress dialog
 * supplied by the caller through user, login, hub, path and visibility loading, then shows the
 * window modally over Revit's main window. The link manager gets this handler and the
 * ExternalEvent, so it can raise further events later. Any exception is logged and swallowed.
 */
using Autodesk.Revit.UI;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Threading;
using System.Windows;
using System.Windows.Interop;
using GarbeRen.Common;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.AutoDesk_Platform_Services.Models;
using GarbeRen.Revit.Views;

namespace GarbeRen.Revit;

public class LinkManagerHandler : IExternalEventHandler
{
	public ProgressBarDialog pg;
	public string UserInfo;
	public string AuthLabel;
	public List<APSHub> APSHubs;
	public ExternalEvent exEvent;

	public LinkManagerHandler(ProgressBarDialog _pg)
	{
		pg = _pg;
	}

    public void Execute(UIApplication app)
	{
		Logger.LogInfo($"{"LinkManagerHandler"}");
		try
		{
			// Pass current doc for EPPs
			var linkManager = new LinkManager(app.ActiveUIDocument.Document, app);
			// Pass handler (this) to _out of RevitModeless context_ flow control
			linkManager.handler = this;
			// Pass external event to raise an external event from RevitModeless ctx
			linkManager.exEvent = exEvent;

			// Each progress update follows the step it labels, so the bar moves 20, 40, (60), 80,
			// 100 as those calls return.
			linkManager.SetUserInformation();
			pg.Update(20, "Getting User Information");
			linkManager.SetAuthenticationButtonLabel();
			pg.Update(40, "Verifying Login");
			// The comparison is ordinal and case-sensitive (TextCompare false). Hubs are fetched
			// only when AuthLabel is exactly "Logout", so a null or differently cased label skips
			// the APS call and leaves APSHubs unchanged.
			if (Operators.CompareString(AuthLabel, "Logout", TextCompare: false) == 0)
			{
				APSHubs = APSTools.GetAPSHubs();
				pg.Update(60, "Getting APS Hubs");
			}
			linkManager.RefreshAllPaths();
			pg.Update(80, "Refreshing Paths");
			linkManager.RefreshAllVisibility();
			pg.Update(100, "Refreshing Visibility");
			Thread.Sleep(2000);

			// Setting Owner to Revit's main window handle parents the WPF window to Revit before
			// it is shown.
			var owner = new WindowInteropHelper(linkManager)
			{
				Owner = app.MainWindowHandle
			};

			pg.Close();
			linkManager.ShowDialog();
		}
		catch (Exception ex)
		{
			ProjectData.SetProjectError(ex);
			var ex2 = ex;
			Logger.LogCritical($"Error in {"LinkManagerHandler"}.Execute", ex2);
			ProjectData.ClearProjectError();
		}
	}

    public string GetName()
	{
		return null;
	}
}
