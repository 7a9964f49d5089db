// Stand-in for System.Windows.Media.Color, Brush, SolidColorBrush and BrushConverter of WPF's
// PresentationCore, which Mono lacks: enough to parse and print the "#AARRGGBB" colours kept in garberen.xml.
using System;
using System.ComponentModel;
using System.Globalization;

namespace System.Windows.Media
{
    public struct Color
    {
        public byte A, R, G, B;

        public static Color FromArgb(byte a, byte r, byte g, byte b) => new Color { A = a, R = r, G = g, B = b };
        public static Color FromRgb(byte r, byte g, byte b) => FromArgb(255, r, g, b);

        public override string ToString() => $"#{A:X2}{R:X2}{G:X2}{B:X2}";
    }

    public abstract class Brush
    {
    }

    public sealed class SolidColorBrush : Brush
    {
        public SolidColorBrush() { }
        public SolidColorBrush(Color color) { Color = color; }
        public Color Color { get; set; }
    }

    /// <summary>Reads "#RGB", "#ARGB", "#RRGGBB" and "#AARRGGBB"; other text throws FormatException.</summary>
    public sealed class BrushConverter : TypeConverter
    {
        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
        {
            string s = (value as string)?.Trim() ?? throw GetConvertFromException(value);
            // Text that does not start with "#", such as a colour name like "Red", throws
            // FormatException here, unlike WPF's BrushConverter, which also accepts the known
            // colour names.
            if (!s.StartsWith("#")) throw new FormatException($"Token is not valid: {s}");
            string hex = s.Substring(1);
            if (hex.Length == 3 || hex.Length == 4)
            {
                string wide = "";
                foreach (char c in hex) wide += new string(c, 2);
                hex = wide;
            }
            if (hex.Length == 6) hex = "FF" + hex;
            if (hex.Length != 8) throw new FormatException($"Token is not valid: {s}");
            uint argb = uint.Parse(hex, NumberStyles.HexNumber, CultureInfo.InvariantCulture);
            return new SolidColorBrush(Color.FromArgb((byte)(argb >> 24), (byte)(argb >> 16), (byte)(argb >> 8), (byte)argb));
        }
    }
}
