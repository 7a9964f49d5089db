using Autodesk.Revit.DB;

namespace GarbeRen.Revit;

/// <summary>
/// Callback invoked by Revit when opening a model from a cloud source.
/// </summary>
public class OpenFromCloudCallback : IOpenFromCloudCallback
{
	/// <summary>
	/// Out-of-date models keep local changes and archived versions open the latest version. Every
	/// other conflict detaches from central.
	/// </summary>
	public OpenConflictResult OnOpenConflict(OpenConflictScenario scenario)
	{
		Logger.LogDebug($"{"OpenFromCloudCallback"}.{"OnOpenConflict"}", null);
		switch (scenario)
		{
			case OpenConflictScenario.OutOfDate:
				return OpenConflictResult.KeepLocalChanges;

			case OpenConflictScenario.VersionArchived:
				return OpenConflictResult.DiscardLocalChangesAndOpenLatestVersion;
		}

		return OpenConflictResult.DetachFromCentral;
	}
}
