namespace GarbeRen.Revit.Models
{
    /// <summary>
    /// Side of the house an exterior dimension string faces. None, the value of a line that is not
    /// tied to an exterior side, is 0, so an unset ExteriorOrientation reads as None. The value is
    /// stored in the extensible storage as its integer.
    /// </summary>
    public enum Orientation
    {
        None,
        Front,
        Back,
        Left,
        Right
    }
}
