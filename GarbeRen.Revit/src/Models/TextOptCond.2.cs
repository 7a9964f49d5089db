using Autodesk.Revit.DB;

using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using GarbeRen.Revit.ViewModels;

using System.Windows;

namespace GarbeRen.Revit.Models
{
    /// <summary>
    /// One rule of a TextOpt, pairing a rule string with the prefix, text and suffix to apply.
    /// ReplaceText defaults to false.
    /// </summary>
    public class TextOptCond : DependencyObject

    {
        #region TextOpt
        public TextOpt TextOpt
        {
            get { return (TextOpt)GetValue(TextOptProperty); }
            set { SetValue(TextOptProperty, value); }
        }
        // Using a DependencyProperty as the backing store for TextOpt.  This enables animation, styling, binding, etc...
        public static DependencyProperty TextOptProperty =
            DependencyProperty.Register("TextOpt", typeof(TextOpt), typeof(TextOptCond));
        #endregion

        #region Rule
        public string Rule
        {
            get { return (string)GetValue(RuleProperty); }
            set { SetValue(RuleProperty, value); }
        }

        // Using a DependencyProperty as the backing store for Rule.  This enables animation, styling, binding, etc...
        public static DependencyProperty RuleProperty =
            DependencyProperty.Register("Rule", typeof(string), typeof(TextOptCond));
        #endregion

        #region Prefix
        public string Prefix
        {
            get { return (string)GetValue(PrefixProperty); }
            set { SetValue(PrefixProperty, value); }
        }
        // Using a DependencyProperty as the backing store for Prefix.  This enables animation, styling, binding, etc...
        public static DependencyProperty PrefixProperty =
            DependencyProperty.Register("Prefix", typeof(string), typeof(TextOptCond));
        #endregion

        #region Text
        public string Text
        {
            get { return (string)GetValue(TextProperty); }
            set { SetValue(TextProperty, value); }
        }
        // Using a DependencyProperty as the backing store for Text. This enables animation, styling, binding, etc...
        public static DependencyProperty TextProperty =
            DependencyProperty.Register("Text", typeof(string), typeof(TextOptCond));
        #endregion

        #region Suffix
        public string Suffix
        {
            get { return (string)GetValue(SuffixProperty); }
            set { SetValue(SuffixProperty, value); }
        }
        // Using a DependencyProperty as the backing store for Suffix.  This enables animation, styling, binding, etc...
        public static DependencyProperty SuffixProperty =
            DependencyProperty.Register("Suffix", typeof(string), typeof(TextOptCond));
        #endregion
        #region ReplaceText
        public bool ReplaceText
        {
            get { return (bool)GetValue(ReplaceTextProperty); }
            set { SetValue(ReplaceTextProperty, value); }
        }
        // Using a DependencyProperty as the backing store for ReplaceText.  This enables animation, styling, binding, etc...
        public static DependencyProperty ReplaceTextProperty =
            DependencyProperty.Register("ReplaceText", typeof(bool), typeof(TextOptCond));
        #endregion
        /// <summary>
        /// Every string is initialised to empty rather than null, because FindDuplicate calls
        /// Rule.ToLower() and compares the strings directly. TextOpt is left null here.
        /// </summary>
        public TextOptCond()
        {
            this.Rule = "";
            this.Prefix = "";
            this.Text = "";
            this.Suffix = "";
        }
        /// <summary>
        /// Keeps a back reference to the owning option. The strings start empty for the same reason
        /// as the parameterless constructor.
        /// </summary>
        public TextOptCond(TextOpt opt, string r="")
        {
            this.TextOpt = opt;
            this.Rule = r;
            this.Prefix = "";
            this.Text = "";
            this.Suffix = "";
        }
    }
}
