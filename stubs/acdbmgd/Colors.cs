// Stand-in for acdbmgd.dll, namespace Autodesk.AutoCAD.Colors (AutoCAD managed API): colours by index or RGB.
using System;

namespace Autodesk.AutoCAD.Colors
{
    /// <summary>
    /// ByBlock and ByLayer carry each other's numbers in this stub, unlike AutoCAD, where ByLayer
    /// is 0xC0 and ByBlock is 0xC1, so code that casts these values to or from numbers sees them
    /// swapped.
    /// </summary>
    public enum ColorMethod : short { ByBlock = 0xC0, ByLayer = 0xC0 + 1, ByColor = 0xC2, ByAci = 0xC3, ByPen = 0xC4, Foreground = 0xC5, LayerOff = 0xC6, LayerFrozen = 0xC7, None = 0xC8 }

    [Serializable]
    public sealed class Color
    {
        private Color(ColorMethod method, short index, byte r, byte g, byte b)
        { ColorMethod = method; ColorIndex = index; Red = r; Green = g; Blue = b; }

        public ColorMethod ColorMethod { get; }
        public short ColorIndex { get; }
        public byte Red { get; }
        public byte Green { get; }
        public byte Blue { get; }
        public bool IsByLayer => ColorMethod == ColorMethod.ByLayer;
        public bool IsByBlock => ColorMethod == ColorMethod.ByBlock;
        public bool IsByAci => ColorMethod == ColorMethod.ByAci;
        public bool IsByColor => ColorMethod == ColorMethod.ByColor;
        public string ColorName => ColorMethod == ColorMethod.ByColor ? $"{Red},{Green},{Blue}" : "";
        public string BookName => "";
        public string ColorNameForDisplay =>
            IsByLayer ? "ByLayer" : IsByBlock ? "ByBlock" : IsByAci ? AciName(ColorIndex) : $"{Red},{Green},{Blue}";
        public System.Drawing.Color ColorValue
        {
            get
            {
                if (IsByColor) return System.Drawing.Color.FromArgb(Red, Green, Blue);
                // Only indices 1 to 6, 8 and 9 get their own colour here; any other index, and any
                // ByLayer or ByBlock colour, gives white, whereas AutoCAD maps each index from 1
                // to 255 to its colour in the full palette.
                switch (ColorIndex)
                {
                    case 1: return System.Drawing.Color.FromArgb(255, 0, 0);
                    case 2: return System.Drawing.Color.FromArgb(255, 255, 0);
                    case 3: return System.Drawing.Color.FromArgb(0, 255, 0);
                    case 4: return System.Drawing.Color.FromArgb(0, 255, 255);
                    case 5: return System.Drawing.Color.FromArgb(0, 0, 255);
                    case 6: return System.Drawing.Color.FromArgb(255, 0, 255);
                    case 8: return System.Drawing.Color.FromArgb(128, 128, 128);
                    case 9: return System.Drawing.Color.FromArgb(192, 192, 192);
                    default: return System.Drawing.Color.FromArgb(255, 255, 255);
                }
            }
        }
        public EntityColor EntityColor => new EntityColor(ColorMethod, ColorIndex, Red, Green, Blue);

        private static string AciName(short i)
        {
            switch (i) { case 1: return "red"; case 2: return "yellow"; case 3: return "green"; case 4: return "cyan"; case 5: return "blue"; case 6: return "magenta"; case 7: return "white"; default: return i.ToString(); }
        }

        public static Color FromColorIndex(ColorMethod colorMethod, short colorIndex) => new Color(colorMethod, colorIndex, 0, 0, 0);
        public static Color FromRgb(byte red, byte green, byte blue) => new Color(ColorMethod.ByColor, 0, red, green, blue);
        public static Color FromColor(System.Drawing.Color value) => FromRgb(value.R, value.G, value.B);
        public static Color FromEntityColor(EntityColor c) => new Color(c.ColorMethod, c.ColorIndex, c.Red, c.Green, c.Blue);
        /// <summary>
        /// bookName is ignored in this stub: three comma-separated numbers give an RGB colour, and
        /// any other name must parse as a short and gives an index colour. AutoCAD instead looks
        /// the name up in the named colour book.
        /// </summary>
        public static Color FromNames(string colorName, string bookName)
        {
            var parts = colorName.Split(',');
            if (parts.Length == 3) return FromRgb(byte.Parse(parts[0]), byte.Parse(parts[1]), byte.Parse(parts[2]));
            return FromColorIndex(ColorMethod.ByAci, short.Parse(colorName));
        }

        public override bool Equals(object obj) =>
            obj is Color c && c.ColorMethod == ColorMethod && c.ColorIndex == ColorIndex && c.Red == Red && c.Green == Green && c.Blue == Blue;
        public override int GetHashCode() => ((int)ColorMethod << 24) ^ (ColorIndex << 16) ^ (Red << 8) ^ Green ^ (Blue << 4);
        public override string ToString() => ColorNameForDisplay;
    }

    [Serializable]
    public struct EntityColor
    {
        public EntityColor(ColorMethod method, short index, byte r, byte g, byte b) { ColorMethod = method; ColorIndex = index; Red = r; Green = g; Blue = b; }
        public EntityColor(byte r, byte g, byte b) : this(ColorMethod.ByColor, 0, r, g, b) { }
        public ColorMethod ColorMethod { get; }
        public short ColorIndex { get; }
        public byte Red { get; }
        public byte Green { get; }
        public byte Blue { get; }
    }

    [Serializable]
    public sealed class Transparency
    {
        public Transparency(byte alpha) { Alpha = alpha; }
        public byte Alpha { get; }
    }
}
