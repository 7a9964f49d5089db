// Stand-in for the image types of WPF's PresentationCore (ImageSource, BitmapSource, BitmapFrame and
// the animation RepeatBehavior), which Mono lacks: what the Revit add-in's start names for its ribbon
// icons and the animated-image attached properties. Nothing is decoded or drawn: a frame keeps the
// bytes it was made from.
using System.IO;

namespace System.Windows.Media
{
    public abstract class ImageSource
    {
    }
}

namespace System.Windows.Media.Imaging
{
    public abstract class BitmapSource : ImageSource
    {
    }

    public sealed class BitmapFrame : BitmapSource
    {
        private BitmapFrame(byte[] data) { Data = data; }

        internal byte[] Data { get; }

        /// <summary>A frame of the image the stream holds; a missing stream throws, as WPF's does.</summary>
        public static BitmapFrame Create(Stream bitmapStream)
        {
            if (bitmapStream == null) throw new ArgumentNullException(nameof(bitmapStream));
            var copy = new MemoryStream();
            bitmapStream.CopyTo(copy);
            return new BitmapFrame(copy.ToArray());
        }
    }
}

namespace System.Windows.Media.Animation
{
    /// <summary>How often an animation repeats; the default (no count, no duration) as WPF's.</summary>
    public struct RepeatBehavior
    {
    }
}
