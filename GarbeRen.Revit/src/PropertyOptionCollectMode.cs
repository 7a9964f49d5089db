namespace GarbeRen.Revit
{
    /// <summary>
    /// Which elements OptionTools.GetPropertyOptions looks at: all of them, all but groups, or
    /// groups only.
    /// </summary>
    public enum PropertyOptionCollectMode
    {
        All,
        ExcludeGroups,
        GroupsOnly
    }
}
