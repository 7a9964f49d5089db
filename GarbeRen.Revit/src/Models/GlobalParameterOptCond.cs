/*
 * Stores one rule-and-value pair for a global parameter option and keeps a display text of the
 * value in step with it. Each change of OptValue runs a callback that formats the value by the
 * type of the owner's global parameter. Text values stay unchanged, yes-no integers become Yes or
 * No, and doubles get unit-formatted text. GlobalParameterOpt has to be set before a non-empty
 * OptValue is assigned, because the callback reads the parameter through it.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using System;
using System.Windows;
using System.Windows.Media.Media3D;

namespace GarbeRen.Revit.Models
{
    public class GlobalParameterOptCond : DependencyObject
    {
        public static DependencyProperty GlobalParameterOptProperty =
                DependencyProperty.Register(
                    "GlobalParameterOpt",
                    typeof(GlobalParameterOpt),
                    typeof(GlobalParameterOptCond));

        public GlobalParameterOpt GlobalParameterOpt
        {
            get { return (GlobalParameterOpt)GetValue(GlobalParameterOptProperty); }
            set { SetValue(GlobalParameterOptProperty, value); }
        }

        public static DependencyProperty RuleProperty =
            DependencyProperty.Register(
                "Rule",
                typeof(string),
                typeof(GlobalParameterOptCond));

        public string Rule
        {
            get { return (string)GetValue(RuleProperty); }
            set { SetValue(RuleProperty, value); }
        }

        public static DependencyProperty OptValueProperty =
            DependencyProperty.Register(
                "OptValue",
                typeof(string),
                typeof(GlobalParameterOptCond),
                new FrameworkPropertyMetadata(OnOptValuePropertyChanged));

        /// <summary>
        /// Recomputes OptDisplayValue from the new OptValue. An empty or null value is copied
        /// straight through without touching the parameter.
        /// </summary>
        private static void OnOptValuePropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug(string.Format("{0}.{1}", nameof(GlobalParameterOptCond), nameof(OnOptValuePropertyChanged)));

            GlobalParameterOptCond opt = (GlobalParameterOptCond)d;

            if (string.IsNullOrEmpty(opt.OptValue))
                opt.OptDisplayValue = opt.OptValue;

            else
            {
                // This cast runs outside the try block, so the owner must be set and its Elem must
                // be a GlobalParameter.
                GlobalParameter gp = (GlobalParameter)(opt.GlobalParameterOpt.Elem);

                ParameterValue paramValue = gp.GetValue();

                try
                {
                    // The branch follows the type of the parameter's current value, not the text
                    // in OptValue. Other value types leave OptDisplayValue as it was.
                    if (paramValue is StringParameterValue)
                        opt.OptDisplayValue = opt.OptValue;

                    else if (paramValue is IntegerParameterValue)
                    {
                        IntegerParameterValue val = (IntegerParameterValue)paramValue;

                        if (gp.GetDefinition().GetDataType() == SpecTypeId.Boolean.YesNo)
                        {
                            // Any integer above zero reads as Yes: "1" gives Yes, while "0" and
                            // "-1" give No.
                            if (Convert.ToInt32(opt.OptValue) > 0)
                                opt.OptDisplayValue = "Yes";
                            else
                                opt.OptDisplayValue = "No";
                        }
                        else
                            opt.OptDisplayValue = opt.OptValue;
                    }
                    else if (paramValue is DoubleParameterValue)
                    {
                        DoubleParameterValue val = (DoubleParameterValue)paramValue;
                        // The text is parsed as a double in Revit internal units. It is then
                        // formatted with the document units for the parameter's data type, with
                        // forEditing set to true.
                        opt.OptDisplayValue = UnitFormatUtils.Format(gp.Document.GetUnits(), gp.GetDefinition().GetDataType(), Convert.ToDouble(opt.OptValue), true);
                    }
                }
                catch (Exception ex)
                {
                    // Text that fails to convert, such as "abc" for a number, gives an empty
                    // display value and a logged warning instead of an exception.
                    opt.OptDisplayValue = "";
                    Logger.LogWarning(ex);
                }
            }
        }

        public string OptValue
        {
            get { return (string)GetValue(OptValueProperty); }
            set { SetValue(OptValueProperty, value); }
        }

        public static DependencyProperty OptDisplayValueProperty =
                DependencyProperty.Register(
                    "OptDisplayValue",
                    typeof(string),
                    typeof(GlobalParameterOptCond));

        public string OptDisplayValue
        {
            get { return (string)GetValue(OptDisplayValueProperty); }
            set { SetValue(OptDisplayValueProperty, value); }
        }

        public GlobalParameterOptCond()
        {
            Rule = "";
            OptValue = "";
            OptDisplayValue = "";
        }

        /// <summary>
        /// The owner is assigned before OptValue, and the empty value keeps the callback from
        /// reading the parameter.
        /// </summary>
        public GlobalParameterOptCond(GlobalParameterOpt opt, string r = "")
        {
            GlobalParameterOpt = opt;
            Rule = r;
            OptValue = "";
            OptDisplayValue = "";
        }
    }
}
