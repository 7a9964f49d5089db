namespace GarbeRen.Revit
{
    /// <summary>
    /// How the Option Assistant places a base plan in the master project: in a new quadrant, into an
    /// existing scope box, or as a child option of one.
    /// </summary>
    public enum MasterProjectPlacementMode
    {
        NewQuadrant,
        AddToExistingScopeBox,
        AddChildOption
    }
}
