namespace GarbeRen.Revit
{
    /// <summary>
    /// Which faces of a wall the interior auto-dimensions measure to. Stored as its integer in the
    /// project setting; a negative stored value means unset (BothCores is then taken).
    /// </summary>
    public enum IntAutoDimWallMode
    {
        ExteriorOnly,
        InteriorOnly,
        BothSides,
        ExteriorCoreOnly,
        InteriorCoreOnly,
        BothCores
    }
}
