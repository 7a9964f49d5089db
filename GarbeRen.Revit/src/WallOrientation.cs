/*
 * Holds four string constants that name the sides of a wall: front, back, left and right.
 */
namespace GarbeRen.Revit
{
    public class WallOrientation
    {
        public const string Front = "Front";
        public const string Back = "Back";
        public const string Left = "Left";
        public const string Right = "Right";
    }
}
