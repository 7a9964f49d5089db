/*
 * Holds one condition of a TextOpt: a rule string, prefix, text and suffix strings, a replace
 * flag, and a back reference to the owning option. Both constructors set the strings to "", so the
 * bound fields start blank rather than null.
 */
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class TextOptCond : DependencyObject
    {
        #region Properties
        /// <summary>
        /// Back reference to the owning option; the parameterless constructor leaves it null.
        /// </summary>
        public TextOpt TextOpt
        {
            get { return (TextOpt)GetValue(TextOptProperty); }
            set { SetValue(TextOptProperty, value); }
        }
        public static DependencyProperty TextOptProperty =
            DependencyProperty.Register(nameof(TextOpt), typeof(TextOpt), typeof(TextOptCond));

        public string Rule
        {
            get { return (string)GetValue(RuleProperty); }
            set { SetValue(RuleProperty, value); }
        }
        public static DependencyProperty RuleProperty =
            DependencyProperty.Register(nameof(Rule), typeof(string), typeof(TextOptCond));

        public string Prefix
        {
            get { return (string)GetValue(PrefixProperty); }
            set { SetValue(PrefixProperty, value); }
        }
        public static DependencyProperty PrefixProperty =
            DependencyProperty.Register(nameof(Prefix), typeof(string), typeof(TextOptCond));

        public string Text
        {
            get { return (string)GetValue(TextProperty); }
            set { SetValue(TextProperty, value); }
        }
        public static DependencyProperty TextProperty =
            DependencyProperty.Register(nameof(Text), typeof(string), typeof(TextOptCond));

        public string Suffix
        {
            get { return (string)GetValue(SuffixProperty); }
            set { SetValue(SuffixProperty, value); }
        }
        public static DependencyProperty SuffixProperty =
            DependencyProperty.Register(nameof(Suffix), typeof(string), typeof(TextOptCond));

        /// <summary>
        /// Registered without metadata, so it starts false in both constructors.
        /// </summary>
        public bool ReplaceText
        {
            get { return (bool)GetValue(ReplaceTextProperty); }
            set { SetValue(ReplaceTextProperty, value); }
        }
        public static DependencyProperty ReplaceTextProperty =
            DependencyProperty.Register(nameof(ReplaceText), typeof(bool), typeof(TextOptCond));

        #endregion

        public TextOptCond()
        {
            Rule = "";
            Prefix = "";
            Text = "";
            Suffix = "";
        }

        /// <summary>
        /// TextOpt.FindDuplicate calls Rule.ToLower(), so it relies on Rule not being null; r
        /// defaults to "" for that reason.
        /// </summary>
        public TextOptCond(TextOpt opt, string r = "" )
        {
            TextOpt = opt;
            Rule = r;
            Prefix = "";
            Text = "";
            Suffix = "";
        }
    }
}
