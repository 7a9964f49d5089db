// Stand-in for WpfAnimatedGif.dll (the WpfAnimatedGif library, not served by the package feed here):
// the attached properties of ImageBehavior; nothing is animated.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Animation;

namespace WpfAnimatedGif
{
    public static class ImageBehavior
    {
        /// <summary>
        /// Registered with no change callback, so setting it only stores the value in this stub; in
        /// WpfAnimatedGif it also sets the Image's Source and plays the animation.
        /// </summary>
        public static readonly DependencyProperty AnimatedSourceProperty =
            DependencyProperty.RegisterAttached("AnimatedSource", typeof(ImageSource), typeof(ImageBehavior), new PropertyMetadata(null));
        public static readonly DependencyProperty RepeatBehaviorProperty =
            DependencyProperty.RegisterAttached("RepeatBehavior", typeof(RepeatBehavior), typeof(ImageBehavior), new PropertyMetadata(default(RepeatBehavior)));
        public static readonly DependencyProperty AutoStartProperty =
            DependencyProperty.RegisterAttached("AutoStart", typeof(bool), typeof(ImageBehavior), new PropertyMetadata(true));

        public static ImageSource GetAnimatedSource(Image obj) => (ImageSource)obj.GetValue(AnimatedSourceProperty);
        public static void SetAnimatedSource(Image obj, ImageSource value) => obj.SetValue(AnimatedSourceProperty, value);
        public static RepeatBehavior GetRepeatBehavior(Image obj) => (RepeatBehavior)obj.GetValue(RepeatBehaviorProperty);
        public static void SetRepeatBehavior(Image obj, RepeatBehavior value) => obj.SetValue(RepeatBehaviorProperty, value);
        public static bool GetAutoStart(Image obj) => (bool)obj.GetValue(AutoStartProperty);
        public static void SetAutoStart(Image obj, bool value) => obj.SetValue(AutoStartProperty, value);
    }
}
