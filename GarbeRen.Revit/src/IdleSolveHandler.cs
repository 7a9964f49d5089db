using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.IO;
using System.Runtime.CompilerServices;
using GarbeRen.Common;
using GarbeRen.Common.Browser.Models;
using GarbeRen.Common.Models;
using GarbeRen.Revit.AutoDesk_Platform_Services;
using GarbeRen.Revit.Views;

namespace GarbeRen.Revit;

/// <summary>
/// Runs at most one queued dispatch job per call. It does so only when a document is open and saved
/// to a path, a server is configured and the dispatch queue directory is valid.
/// </summary>
public class IdleSolveHandler : IExternalEventHandler
{
	private object _tokenHandler = new TokenHandler(null);

	/// <summary>
	/// Maps the note's job type to a strategy. An unknown type throws NotSupportedException, which
	/// Execute catches and records as a failed job.
	/// </summary>
	private IIdlingSolveJobStrategy GetSolveJobStrategy(DispatchNote dn, UIApplication uiapp, Document doc)
	{
		Logger.LogDebug($"{"IdleSolveHandler"}.{"GetSolveJobStrategy"}", null);
		switch (dn.JobType)
		{
			case JobType.LotSolve:
				return new IdlingLotSolveJobStrategy();

			case JobType.MasterSetSolve:
				return new IdlingMasterSetSolveJobStrategy(uiapp, doc);

			case JobType.MultifamilySolve:
				return new IdlingMultifamilySolveJobStrategy(uiapp, doc);

			case JobType.QCMasterSetSolve:
				return new IdlingQcMasterSetSolveJobStrategy(uiapp, doc);

			default:
				throw new NotSupportedException($"JobType {dn.JobType} is not supported.");
		}
	}

    public string GetName()
	{
		return null;
	}

    /// <summary>
    /// Because this is async void, Revit regains control at the first await. The busy flag is
    /// cleared only after the strategy completes or throws.
    /// </summary>
    public async void Execute(UIApplication app)
	{
		Logger.LogInfo($"{"IdleSolveHandler"}");
		if (!IdleSolveGuard.IsNoActiveDocumentAndAutoStartRemote(app))
		{
			// Get instances of required variables
			var uiapp = app.ActiveUIDocument.Application;
			var uidoc = app.ActiveUIDocument;
			var doc = uidoc.Document;

			// Verify required conditions
			if (!IdleSolveGuard.IsNoDocumentPath(app) && !IdleSolveGuard.IsNoServer())
			{
				// Get dispatch queue directory from settings
				var dQueueDir = new DirectoryInfo(SettingTools.GetAppSetting("DispatchQueueFolder"));

				// Get the global priority from settings, set to Normal(5) on fail
				GlobalPriority globalPriority;

				// A missing or non-numeric setting falls back to Normal. An integer outside the
				// defined GlobalPriority values is cast without error and kept.
				try
				{
					globalPriority = (GlobalPriority)Conversions.ToInteger(SettingTools.GetAppSetting("GlobalPriority"));
				}
				catch (Exception ex)
				{
					ProjectData.SetProjectError(ex);
					var priorityEx = ex;

					// If we fail to get a valid global priority setting value just use regular(5)
					globalPriority = GlobalPriority.Normal;
					ProjectData.ClearProjectError();
				}

				if (!IdleSolveGuard.IsInvalidDispatchDirectory(dQueueDir))
				{
					// The server is marked authorized exactly when the late-bound IsTokenActive
					// returns true. Authorization and last-updated are refreshed on every pass,
					// before any note is fetched, even when none is pending.
					if (Conversions.ToBoolean(RuntimeHelpers.GetObjectValue(Operators.NotObject(NewLateBinding.LateGet(_tokenHandler, null, "IsTokenActive", new object[0], null, null, null)))))
					{
						// Update ServerInfo to _not_ be authorized
						ExtApp.thisApp.Server.UpdateIsAuthorized(false);
					}
					else
					{
						// Update ServerInfo to be authorized
						ExtApp.thisApp.Server.UpdateIsAuthorized(true);
					}

					// Update ServerInfo last updated
					ExtApp.thisApp.Server.UpdateLastUpdated();

					// Delete Inactive Sessions
					GarbeRen.Common.Models.Server.DeleteInactiveServers(dQueueDir, 1);

					// Check for pending dispatch jobs to process
					var dn = DispatchTools.GetNextDispatchNote(ServerType.DataCenter, dQueueDir, globalPriority);

					if (!IdleSolveGuard.IsNoDispatchNote(dn))
					{
						// Get the Server Dispatch Directory
						var svrDir = DispatchTools.GetServerSessionDispatchDir(dQueueDir, true);

						if (!IdleSolveGuard.IsAuthorizationBlocked(dn, dQueueDir))
						{
							try
							{
								if (!IdleSolveGuard.IsDispatchJobFailed(dn, svrDir))
								{
									// Indicate the server is busy
									ExtApp.thisApp.ServerPanel.IsProcessing = true;
									ExtApp.thisApp.ServerPanel.Focus();

									Logger.LogInfo($"{"IdleSolveHandler"}.{dn.JobType}");

									var strategy = GetSolveJobStrategy(dn, uiapp, doc);
									// Awaited so that IsProcessing stays true for the whole job.
									await strategy.Execute(app, dn, dQueueDir);

									// Indicate we're no longer busy
									ExtApp.thisApp.ServerPanel.IsProcessing = false;
								}
							}
							catch (Exception ex)
							{
								ProjectData.SetProjectError(ex);
								var ex2 = ex;

								// Only the exception message is recorded against the job before
								// the busy flag is cleared.
								DispatchTools.FailJob(dn, dQueueDir, ex2.Message);

								// Indicate we're no longer busy
								ExtApp.thisApp.ServerPanel.IsProcessing = false;

								Logger.LogCritical($"Error in {"IdleSolveHandler"}.Execute", ex2);
								ProjectData.ClearProjectError();
							}
						}
					}
				}
			}
		}
	}
}
