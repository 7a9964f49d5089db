/*
 * Answers Revit's cloud open conflicts: an out-of-date copy keeps local changes, an archived
 * version opens the latest version instead, and anything else detaches from central.
 */
using Autodesk.Revit.DB;

namespace GarbeRen.Revit;

public class OpenFromCloudCallback : IOpenFromCloudCallback
{
    public OpenConflictResult OnOpenConflict(OpenConflictScenario scenario)
    {
        Logger.LogDebug($"{nameof(OpenFromCloudCallback)}.{nameof(OnOpenConflict)}");

        return scenario switch
        {
            OpenConflictScenario.OutOfDate
                => OpenConflictResult.KeepLocalChanges,
            OpenConflictScenario.VersionArchived
                => OpenConflictResult.DiscardLocalChangesAndOpenLatestVersion,
            _
                => OpenConflictResult.DetachFromCentral
        };
    }
}
