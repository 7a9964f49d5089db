namespace GarbeRen.Revit;

/// <summary>
/// Names of the app settings the idle solve reads (IdleSolveHandler takes them with nameof, so the
/// member names are the setting keys; ServerPanel writes the same keys as plain strings).
/// </summary>
public static class GarbeRenConstants
{
    public const string DispatchQueueFolder = nameof(DispatchQueueFolder);
    public const string GlobalPriority = nameof(GlobalPriority);
}
