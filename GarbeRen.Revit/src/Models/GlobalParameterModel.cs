using Autodesk.Revit.DB;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    /// <summary> Represents a global parameter of an Autodesk Revit document. </summary>
    public class GlobalParameterModel : DependencyObject
    {
        /// <summary> GlobalParameter dependency property. </summary>
        public static DependencyProperty GlobalParameterProperty = DependencyProperty.Register("GlobalParameter", typeof(GlobalParameter), typeof(GlobalParameterModel)) ;

        /// <summary> <inheritdoc cref="GlobalParameter"/> </summary>
        public GlobalParameter GlobalParameter
        {
            get { return (GlobalParameter)GetValue(GlobalParameterProperty) ; }
            set { SetValue(GlobalParameterProperty, value) ; }
        }

        /// <summary> Name dependency property. </summary>
        public static DependencyProperty NameProperty = DependencyProperty.Register("Name", typeof(string), typeof(GlobalParameterModel)) ;

        /// <summary> <inheritdoc cref="Name"/> </summary>
        public string Name
        {
            get { return System.Convert.ToString(GetValue(NameProperty)) ; }
            set { SetValue(NameProperty, value) ; }
        }

        public static DependencyProperty ValueAsStringProperty = DependencyProperty.Register("ValueAsString", typeof(string), typeof(GlobalParameterModel)) ;

        /// <summary> <inheritdoc cref="ValueAsString"/> </summary>
        public string ValueAsString
        {
            get { return System.Convert.ToString(GetValue(ValueAsStringProperty)) ; }
            set { SetValue(ValueAsStringProperty, value) ; }
        }

        /// <summary> Project Units dependency property. </summary>
        public static DependencyProperty UnitsProperty = DependencyProperty.Register("Units", typeof(Units), typeof(GlobalParameterModel)) ;

        /// <summary> <inheritdoc cref="Units"/> </summary>
        public Units Units
        {
            get { return (Units)GetValue(UnitsProperty) ; }
            set { SetValue(UnitsProperty, value) ; }
        }

        /// <summary> Creates a new GlobalParameterModel instance. </summary>
        public GlobalParameterModel()
        {
            Name = "" ;
            ValueAsString = "" ;
        }

        /// <summary> Creates a new GlobalParameterModel instance. </summary>
        /// <param name="gp"> Global parameter reference. </param>
        public GlobalParameterModel(Document doc, GlobalParameter gp)
        {
            GlobalParameter = gp ;
            InternalDefinition iDef = gp.GetDefinition() ;
            Name = iDef.Name ;

            // The document units are captured once here and are not refreshed if the project units
            // change later.
            Units = doc.GetUnits() ;

            // Value types other than string, integer and double leave ValueAsString unset, so it
            // reads as an empty string.
            ParameterValue val = gp.GetValue() ;

            if (val is StringParameterValue)
            {
                StringParameterValue spv = ( StringParameterValue )val ;
                ValueAsString = spv.Value ;
            }
            else if (val is IntegerParameterValue)
            {
                IntegerParameterValue ipv = ( IntegerParameterValue )val ;
                // A Yes/No parameter shows up here as its integer, not as "Yes" or "No".
                ValueAsString = System.Convert.ToString(ipv.Value) ;
            }
            else if (val is DoubleParameterValue)
            {
                DoubleParameterValue dpv = ( DoubleParameterValue )val ;
                // This is the raw stored number in the current culture's format, not a value
                // formatted with Units.
                ValueAsString = System.Convert.ToString(dpv.Value) ;
            }
        }
    }
}
