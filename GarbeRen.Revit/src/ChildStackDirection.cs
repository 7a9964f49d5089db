namespace GarbeRen.Revit
{
    /// <summary>
    /// Direction in which child option boxes are stacked from their parent in the master project;
    /// ChildStackDirectionExtensions maps each one to its label and offset vector.
    /// </summary>
    public enum ChildStackDirection
    {
        Right,
        Left,
        Up,
        Down
    }
}
