namespace GarbeRen.Revit
{
    /// <summary>
    /// Names of the machine settings the remote server reads (SettingTools.GetAppSetting).
    /// </summary>
    public static class GarbeRenConstants
    {
        public const string DispatchQueueFolder = nameof(DispatchQueueFolder);
        public const string GlobalPriority = nameof(GlobalPriority);
    }
}
