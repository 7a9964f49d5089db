/*
 * Models a text option as an ordered list of conditions bound to WPF, tied to the Revit element
 * held in Elem by the base class. FindDuplicate scans other options for one whose conditions match
 * position by position. When a document is given, it also needs
 * OptionLabelTools.GroupInPlaceOptionLabels to accept the pair. The constructor seeds one empty
 * condition that points back to this option, so Conditions is never empty at first.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using System.Windows;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using GarbeRen.Common.Models;

namespace GarbeRen.Revit.Models
{
    public class TextOpt : ObjectOptBase
    {
        public bool IsLoading;
        public EditTextOptHandler m_Handler;
        public ExternalEvent m_ExEvent;

        #region Properties
        public ObservableCollection<TextOptCond> Conditions
        {
            get { return (ObservableCollection<TextOptCond>)GetValue(ConditionsProperty); }
            set { SetValue(ConditionsProperty, value); }
        }
        public static DependencyProperty ConditionsProperty =
            DependencyProperty.Register(nameof(Conditions), typeof(ObservableCollection<TextOptCond>), typeof(TextOpt));

        public TextOptCond SelCond
        {
            get { return (TextOptCond)GetValue(SelCondProperty); }
            set { SetValue(SelCondProperty, value); }
        }
        public static readonly DependencyProperty SelCondProperty =
            DependencyProperty.Register(nameof(SelCond), typeof(TextOptCond), typeof(TextOpt));
        #endregion

        /// <summary>
        /// Two options match only when their condition counts are equal and each pair at the same
        /// index agrees. Rule is compared ignoring case; Prefix, Text, Suffix and ReplaceText must
        /// be exactly equal. Order matters, so [A, B] does not match [B, A]. An empty list returns
        /// null, and a null ps is replaced by a fresh ProjectSettings before use.
        /// </summary>
        public TextOpt? FindDuplicate(List<TextOpt> DistinctOpts, Document doc = null, ProjectSettings ps = null)
        {
            Logger.LogDebug($"{nameof(TextOpt)}.{nameof(FindDuplicate)}");
            ps ??= new ProjectSettings();
            foreach (var opt in DistinctOpts)
            {
                if (opt.Conditions.Count == Conditions.Count)
                {
                    bool match = true;
                    for (int i = 0; i < opt.Conditions.Count; i++)
                    {
                        var optCond = opt.Conditions[i];
                        var condition = Conditions[i];
                        if (optCond.Rule.ToLower() != condition.Rule.ToLower() ||
                            optCond.Prefix != condition.Prefix ||
                            optCond.Text != condition.Text ||
                            optCond.Suffix != condition.Suffix ||
                            optCond.ReplaceText != condition.ReplaceText)
                        {
                            match = false;
                            break;
                        }
                    }
                    // With no document, the first matching option is returned at once. Otherwise
                    // GroupInPlaceOptionLabels decides, and a rejected match lets the search carry
                    // on to the remaining options.
                    if (match)
                        if ( doc == null || OptionLabelTools.GroupInPlaceOptionLabels(doc, ps, Elem, opt.Elem) )
                            return opt;
                }
            }
            return null;
        }

        /// <summary>
        /// IsLoading starts false. The seed condition is passed this option as its owner, so every
        /// new TextOpt has exactly one condition with an empty rule.
        /// </summary>
        public TextOpt(Element? _elem = null)
        {
            IsLoading = false;
            Elem = _elem;
            Conditions = new ObservableCollection<TextOptCond>();
            Conditions.Add(new TextOptCond(this));
        }
    }
}
