namespace GarbeRen.Revit
{
    /// <summary>
    /// Which faces of a wall the interior auto-dimensions measure to. Stored as its integer in the
    /// project setting; a negative stored value means unset, which the solve and the exterior
    /// defaults read as 1 and the settings dialog shows as BothCores: BothCores is 1.
    /// </summary>
    public enum IntAutoDimWallMode
    {
        ExteriorOnly,
        BothCores,
        InteriorOnly,
        BothSides,
        ExteriorCoreOnly,
        InteriorCoreOnly
    }
}
