/*
 * Wraps a Revit global parameter for display, with its name, the document's units and a text form
 * of its value. All values are read once at construction and do not follow later changes to the
 * parameter.
 */
using Autodesk.Revit.DB;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class GlobalParameterModel : DependencyObject
    {
        public static DependencyProperty GlobalParameterProperty =
                DependencyProperty.Register(
                    "GlobalParameter",
                    typeof(GlobalParameter),
                    typeof(GlobalParameterModel));

        public GlobalParameter GlobalParameter
        {
            get { return (GlobalParameter)GetValue(GlobalParameterProperty); }
            set { SetValue(GlobalParameterProperty, value); }
        }

        public static DependencyProperty NameProperty =
                DependencyProperty.Register(
                    "Name",
                    typeof(string),
                    typeof(GlobalParameterModel));

        public string Name
        {
            get { return (string)GetValue(NameProperty); }
            set { SetValue(NameProperty, value); }
        }

        public static DependencyProperty ValueAsStringProperty =
            DependencyProperty.Register(
                "ValueAsString",
                typeof(string),
                typeof(GlobalParameterModel));

        public string ValueAsString
        {
            get { return (string)GetValue(ValueAsStringProperty); }
            set { SetValue(ValueAsStringProperty, value); }
        }

        public static DependencyProperty UnitsProperty =
            DependencyProperty.Register(
                "Units",
                typeof(Units),
                typeof(GlobalParameterModel));

        /// <summary>
        /// Document units captured at construction; the parameterless constructor leaves this null.
        /// </summary>
        public Units Units
        {
            get { return (Units)GetValue(UnitsProperty); }
            set { SetValue(UnitsProperty, value); }
        }

        /// <summary>
        /// Name and value text start empty, while GlobalParameter and Units stay null.
        /// </summary>
        public GlobalParameterModel()
        {
            Name = "";
            ValueAsString = "";
        }

        /// <summary>
        /// Reads the definition name and converts the current value to text according to its
        /// concrete value type.
        /// </summary>
        public GlobalParameterModel(Document doc, GlobalParameter gp)
        {
            GlobalParameter = gp;

            InternalDefinition param = gp.GetDefinition();
            Name = param.Name;

            Units = doc.GetUnits();

            ParameterValue paramValue = gp.GetValue();

            // Only string, integer and double values are converted. For any other value type, this
            // constructor leaves ValueAsString null.
            if (paramValue is StringParameterValue)
            {
                StringParameterValue val = (StringParameterValue)paramValue;
                ValueAsString = val.Value;
            }
            else if (paramValue is IntegerParameterValue)
            {
                IntegerParameterValue val = (IntegerParameterValue)paramValue;
                ValueAsString = val.Value.ToString();
            }
            else if (paramValue is DoubleParameterValue)
            {
                DoubleParameterValue val = (DoubleParameterValue)paramValue;
                // The plain double ToString applies no unit formatting, so the text shows the raw
                // internal-unit number in the current culture's number format.
                ValueAsString = val.Value.ToString();
            }
        }
    }
}
