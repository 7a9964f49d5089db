namespace GarbeRen.Revit
{
    /// <summary>
    /// One of the four quadrants of the village grid around the base plan. VillageGridCodec writes
    /// and reads it by name.
    /// </summary>
    public enum QuadrantPosition
    {
        UpperRight,
        UpperLeft,
        LowerLeft,
        LowerRight
    }
}
