/*
 * Plain value type grouping a window's height, width and minimum width, filled in together by its
 * three-argument constructor.
 */
namespace GarbeRen.Revit.ViewModels
{
    public struct WindowSize
    {
        public double Height;
        public double Width;
        public double MinWidth;

        public WindowSize(double height, double width, double minWidth)
        {
            this = default(WindowSize);
            Height = height;
            Width = width;
            MinWidth = minWidth;
        }
    }
}
