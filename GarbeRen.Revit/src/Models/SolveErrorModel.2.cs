/*
 * Holds one reported error for display: its type, severity, description and resolution text, plus
 * two lists of integer element ids. All values are WPF dependency properties, and the constructor
 * fills every one so a bound view never starts with null.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class SolveErrorModel : DependencyObject
    {
        public static DependencyProperty TypeProperty = DependencyProperty.Register("Type", typeof(string), typeof(SolveErrorModel));
        

        public static DependencyProperty SeverityProperty = DependencyProperty.Register("Severity", typeof(string), typeof(SolveErrorModel));


        public static DependencyProperty DescriptionProperty = DependencyProperty.Register("Description", typeof(string), typeof(SolveErrorModel));


        /// <summary>
        /// The property is registered under the name "Resolution", so XAML bindings must use that
        /// exact spelling.
        /// </summary>
        public static DependencyProperty ResolutionProperty = DependencyProperty.Register("Resolution", typeof(string), typeof(SolveErrorModel));


        /// <summary>
        /// List&lt;int&gt; raises no change events, so adding ids to an existing list does not
        /// refresh a bound view; assigning a new list through the setter does.
        /// </summary>
        public static DependencyProperty FailingElementIdsProperty = DependencyProperty.Register("FailingElementIds", typeof(List<int>), typeof(SolveErrorModel));


        /// <summary>
        /// The same notification rule as for FailingElementIds applies to this list.
        /// </summary>
        public static DependencyProperty AdditionalElementIdsProperty = DependencyProperty.Register("AdditionalElementIds", typeof(List<int>), typeof(SolveErrorModel));


        /// <summary>
        /// Each wrapper only casts the stored object back, and the setters hold no checks, so any
        /// string, null included, is accepted.
        /// </summary>
        public string Type
        {
            get
            {
                return (string)GetValue(TypeProperty);
            }
            set
            {
                SetValue(TypeProperty, value);
            }
        }
        public string Severity
        {
            get
            {
                return (string)GetValue(SeverityProperty);
            }
            set
            {
                SetValue(SeverityProperty, value);
            }
        }
        public string Description
        {
            get
            {
                return (string)GetValue(DescriptionProperty);
            }
            set
            {
                SetValue(DescriptionProperty, value);
            }
        }
        public string Resolution
        {
            get
            {
                return (string)GetValue(ResolutionProperty);
            }
            set
            {
                SetValue(ResolutionProperty, value);
            }
        }

        public List<int> FailingElementIds
        {
            get
            {
                return (List<int>)GetValue(FailingElementIdsProperty);
            }
            set
            {
                SetValue(FailingElementIdsProperty, value);
            }
        }

        public List<int> AdditionalElementIds
        {
            get
            {
                return (List<int>)GetValue(AdditionalElementIdsProperty);
            }
            set
            {
                SetValue(AdditionalElementIdsProperty, value);
            }
        }


        /// <summary>
        /// Each instance gets its own two lists, so ids added to one error never show up on
        /// another.
        /// </summary>
        public SolveErrorModel()
        {
            // Empty strings rather than null keep text bindings and string calls working before
            // real values are filled in.
            Type = "";
            Severity = "";
            Description = "";
            Resolution = "";
            FailingElementIds = [];
            AdditionalElementIds = [];
        }
    }
}
