using Autodesk.Revit.DB;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using GarbeRen.Common.Models;

namespace GarbeRen.Revit.Models
{
    /// <summary>
    /// An element option guarded by a rule, with duplicate detection against other options.
    /// </summary>
    public class ObjectOpt : ObjectOptBase
    {

        #region Dependency Properties

        /// <summary>
        /// Rule Dependency Property
        /// </summary>
        public static readonly DependencyProperty RuleProperty =
            DependencyProperty.Register("Rule", typeof(string), typeof(ObjectOpt));

        #endregion
        
        #region Properties
        
        /// <summary>
        /// Rule Property - get or sets Rule Dependency Property value
        /// </summary>
        public string Rule
        {
            get
            {
                return (string)GetValue(RuleProperty);
            }

            set
            {
                SetValue(RuleProperty, value);
            }
        }

        #endregion

        #region Methods

        /// <summary>
        ///     Determines whether this <see cref="ObjectOpt"/> has a duplicate
        ///     in a list of options.
        /// </summary>
        public ObjectOpt FindDuplicate(List<ObjectOpt> DistinctOpts, Document doc = null, ProjectSettings ps = null)
        {
            Logger.LogDebug($"{nameof(ObjectOpt)}.{nameof(FindDuplicate)}");
            if (ps == null)
            {
                // Default settings are used when none are passed, so the group check always has
                // settings.
                ps = new ProjectSettings();
            }
            // Makes sure only one warning box shows per call, however many options fail the group
            // check.
            bool alertedDuplicateOptGroup = false;

            foreach (ObjectOpt oo in DistinctOpts)
            {
                // Check to see if member of same group - if not, not duplicate
                try // Group in place fails if not an instance
                {
                    // Also check if the Option Group first since not in the same option group
                    // is the same as not a duplicate
                    if ((oo.Rule ?? "") == (Rule ?? "")) // Check rule first to distinguish
                    {
                        // Rules are compared first because that is cheap and skips the model
                        // lookup for most options.
                        if (doc == null || OptionLabelTools.GroupInPlaceOptionLabels(doc, ps, Elem, oo.Elem))
                        {
                            return oo; // Is in same group - by Option Group
                        }
                    }
                }

                catch (InvalidOperationException ioe)
                {
                    // Catch specific exception from GroupInPlaceOptionLabels
                    if (ioe.Source == $"{nameof(OptionLabelTools)}.{nameof(OptionLabelTools.GroupInPlaceOptionLabels)}")
                    {
                        Logger.LogWarning(ioe);
                        if (!alertedDuplicateOptGroup)
                        {
                            MessageBox.Show(ioe.Message, "GarbeRen", MessageBoxButton.OK, MessageBoxImage.Warning);
                            alertedDuplicateOptGroup = true;
                        }
                        continue; // Skip this object and keep going
                    }
                    else
                    {
                        throw; // Re-throw other exceptions
                    }
                }
            }

            return null;
        }


        #endregion

        #region Constructors

        public ObjectOpt()
        {
            Rule = "";
            Elems = new ObservableCollection<Element>();
        }

        #endregion

    }
}
