using Autodesk.Revit.DB;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.ObjectModel;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    /// <summary>
    /// An option set whose Elem is a GlobalParameter. The OptValue change handler relies on that
    /// when it casts Elem.
    /// </summary>
    public class GlobalParameterOpt : ObjectOptBase
    {
        /// <summary> Conditions Property. </summary>
        public static DependencyProperty ConditionsProperty = DependencyProperty.Register("Conditions", typeof(ObservableCollection<GlobalParameterOptCond>), typeof(GlobalParameterOpt)) ;

        /// <summary> <inheritdoc cref="Conditions"/> </summary>
        public ObservableCollection<GlobalParameterOptCond> Conditions
        {
            get { return (ObservableCollection<GlobalParameterOptCond>)GetValue(ConditionsProperty) ; }
            set { SetValue(ConditionsProperty, value) ; }
        }

        /// <summary> Selected Condition Property. Controls which condition is visible in the right panel. </summary>
        public static readonly DependencyProperty SelCondProperty = DependencyProperty.Register("SelCond", typeof(GlobalParameterOptCond), typeof(GlobalParameterOpt)) ;

        /// <summary> <inheritdoc cref="SelCond"/> </summary>
        public GlobalParameterOptCond SelCond
        {
            get { return (GlobalParameterOptCond)GetValue(SelCondProperty) ; }
            set { SetValue(SelCondProperty, value) ; }
        }

        /// <summary> Creates a new GlobalParameterOpt instance. </summary>
        /// <param name="_elem"> Document element. </param>
        public GlobalParameterOpt(Element _elem = null)
        {
            Elem = _elem ;
            // Unlike ExtOpeningAutoDim, this option starts with no conditions.
            Conditions = new ObservableCollection<GlobalParameterOptCond>() ;
        }
    }

    public class GlobalParameterOptCond : DependencyObject
    {
        /// <summary> GlobalParameterOpt Property. </summary>
        public static DependencyProperty GlobalParameterOptProperty = DependencyProperty.Register("GlobalParameterOpt", typeof(GlobalParameterOpt), typeof(GlobalParameterOptCond)) ;

        /// <summary> <inheritdoc cref="GlobalParameterOpt"/> </summary>
        public GlobalParameterOpt GlobalParameterOpt
        {
            get { return (GlobalParameterOpt)GetValue(GlobalParameterOptProperty) ; }
            set { SetValue(GlobalParameterOptProperty, value) ; }
        }

        /// <summary> Rule Property. </summary>
        public static DependencyProperty RuleProperty = DependencyProperty.Register("Rule", typeof(string), typeof(GlobalParameterOptCond)) ;

        /// <summary> <inheritdoc cref="Rule"/> </summary>
        public string Rule
        {
            get { return System.Convert.ToString(GetValue(RuleProperty)) ; }
            set { SetValue(RuleProperty, value) ; }
        }

        /// <summary> Option Value Property. </summary>
        public static DependencyProperty OptValueProperty = DependencyProperty.Register("OptValue", typeof(string), typeof(GlobalParameterOptCond),
                                                                                                      new FrameworkPropertyMetadata(new PropertyChangedCallback(OnOptValuePropertyChanged))) ;

        /// <summary> Updates the display value when the option value changes. </summary>
        private static void OnOptValuePropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            Logger.LogDebug($"{nameof(GlobalParameterOptCond)}.{nameof(OnOptValuePropertyChanged)}") ;
            // This runs on every OptValue change, including the empty value assigned by the
            // constructors.
            GlobalParameterOptCond goc = ( GlobalParameterOptCond )d ;

            // An empty value is copied straight through, so the parent option is not touched. That
            // is why the parameterless constructor, which leaves GlobalParameterOpt null, still
            // works.
            if (string.IsNullOrEmpty(goc.OptValue))
                goc.OptDisplayValue = goc.OptValue ;
            else
            {
                // This cast sits outside the try block. A non-empty value therefore needs the
                // parent option set and its Elem to be a GlobalParameter.
                GlobalParameter gp = ( GlobalParameter )goc.GlobalParameterOpt.Elem ;
                // The type of the parameter's current value decides how the text is read, not the
                // text itself.
                ParameterValue val = gp.GetValue() ;

                try
                {
                    if (val is StringParameterValue) // String
                        goc.OptDisplayValue = goc.OptValue ;
                    else if (val is IntegerParameterValue)
                    {
                        IntegerParameterValue ipv = ( IntegerParameterValue )val ;
                        if (gp.GetDefinition().GetDataType() == SpecTypeId.Boolean.YesNo)
                        {
                            // Any integer above zero shows "Yes", for example "2" gives "Yes",
                            // while "0" or "-1" gives "No". Text that is not numeric throws and is
                            // handled below.
                            if (Conversions.ToInteger(goc.OptValue) > 0)
                                goc.OptDisplayValue = "Yes" ;
                            else
                                goc.OptDisplayValue = "No" ;
                        }
                        else
                            goc.OptDisplayValue = goc.OptValue ;
                    }
                    else if (val is DoubleParameterValue)
                    {
                        DoubleParameterValue dpv = ( DoubleParameterValue )val ;
                        // The text is parsed as a double in stored units and then formatted with
                        // the document units, including the unit symbol.
                        goc.OptDisplayValue = UnitFormatUtils.Format(gp.Document.GetUnits(), gp.GetDefinition().GetDataType(), Conversions.ToDouble(goc.OptValue), true) ;
                    }
                }
                catch (Exception ex)
                {
                    goc.OptDisplayValue = "" ; // We'll get an error if they enter a value that doesn't match the data type.
                    Logger.LogWarning(ex) ;
                }
            }
        }

        /// <summary> The value of the global parameter associated to this option. </summary>
        public string OptValue
        {
            get { return System.Convert.ToString(GetValue(OptValueProperty)) ; }
            set { SetValue(OptValueProperty, value) ; }
        }

        public static DependencyProperty OptDisplayValueProperty = DependencyProperty.Register("OptDisplayValue", typeof(string), typeof(GlobalParameterOptCond)) ;

        /// <summary> The formatted representation of the global parameter according to its data type. Includes a unit symbol.</summary>
        public string OptDisplayValue
        {
            get { return System.Convert.ToString(GetValue(OptDisplayValueProperty)) ; }
            set { SetValue(OptDisplayValueProperty, value) ; }
        }

        /// <summary> Creates a new GlobalParameterOptCond instance. </summary>
        public GlobalParameterOptCond()
        {
            // Setting OptValue here fires the change handler with an empty value, which only
            // clears OptDisplayValue.
            Rule = "" ;
            OptValue = "" ;
            OptDisplayValue = "" ;
        }

        /// <summary> Creates a new GlobalParameterOptCond instance. </summary>
        /// <param name="opt"> A reference to the parent option. </param>
        public GlobalParameterOptCond(GlobalParameterOpt opt, string r = "")
        {
            GlobalParameterOpt = opt ;
            Rule = r ;
            OptValue = "" ;
            OptDisplayValue = "" ;
        }
    }
}
