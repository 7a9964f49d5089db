/*
 * Describes a text option for one element as an ordered list of TextOptCond rows. Each row has a
 * rule, prefix, text, suffix and replace flag, exposed as dependency properties for binding.
 * FindDuplicate returns an equivalent option already present in a list. A new instance always
 * starts with a single blank condition that points back to it.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

using System.Windows;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Models
{
    public class TextOpt : ObjectOptBase
    {
        public bool IsLoading;

        public EditTextOptHandler m_Handler;
        public ExternalEvent m_ExEvent;

        #region Condition
        public ObservableCollection<TextOptCond> Conditions
        {
            get { return (ObservableCollection<TextOptCond>)GetValue(ConditionsProperty); }
            set { SetValue(ConditionsProperty, value); }
        }
        // Using a DependencyProperty as the backing store for Conditions. This enables animation, styling, binding, etc...
        public static DependencyProperty ConditionsProperty =
            DependencyProperty.Register("Conditions", typeof(ObservableCollection<TextOptCond>), typeof(TextOpt));
        #endregion


        // Using a DependencyProperty as the backing store for SelCond.  This enables animation, styling, binding, etc...
        public static readonly DependencyProperty SelCondProperty =
            DependencyProperty.Register("SelCond", typeof(TextOptCond), typeof(TextOpt));
        public TextOptCond SelCond
        {
            get { return (TextOptCond)GetValue(SelCondProperty); }
            set { SetValue(SelCondProperty, value); }
        }
        /// <summary>
        /// Returns the first option in DistinctOpts whose conditions equal this option's conditions
        /// position by position, or null if there is none. Order counts, so [A, B] does not match
        /// [B, A]. Without a document, equal conditions are enough. With a document,
        /// OptionLabelTools.GroupInPlaceOptionLabels must also return true for the two elements,
        /// and a false result moves on to the next candidate. A missing ps is replaced by a new
        /// ProjectSettings.
        /// </summary>
        public TextOpt FindDuplicate(List<TextOpt> DistinctOpts, Document doc = null, ProjectSettings ps = null)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "TextOpt", "FindDuplicate"), null);
            if (ps == null) ps = new ProjectSettings();
            foreach (TextOpt chkOpt in DistinctOpts)
            {
                if (chkOpt.Conditions.Count == this.Conditions.Count)
                {
                    bool result = true;
                    for (int i = 0; i <= chkOpt.Conditions.Count - 1; i++)
                    {
                        TextOptCond chkTextCond = chkOpt.Conditions[i];
                        TextOptCond ji = this.Conditions[i];
                        // Only Rule is compared case-insensitively, so "Wall" matches "WALL".
                        // Prefix, Text and Suffix must match exactly, and ReplaceText must be the
                        // same flag.
                        if (!(chkTextCond.Rule.ToLower() == ji.Rule.ToLower() &&
                            chkTextCond.Prefix == ji.Prefix &&
                            chkTextCond.Text == ji.Text &&
                            chkTextCond.Suffix == ji.Suffix &&
                            chkTextCond.ReplaceText == ji.ReplaceText))
                        {
                            result = false;
                            break;
                        }
                    }
                    if (result == true)
                    {
                        if (doc == null || OptionLabelTools.GroupInPlaceOptionLabels(doc, ps, this.Elem, chkOpt.Elem))
                            {
                                return chkOpt;
                            }
                    }
                }
            }
            return null;

        }
        public TextOpt(Element _elem = null)
        {
            IsLoading = false;
            this.Elem = _elem;
            Conditions = new ObservableCollection<TextOptCond>
                {
                    new TextOptCond(this, "")
                };
        }
    }
}
