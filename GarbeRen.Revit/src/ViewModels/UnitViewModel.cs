/*
 * Holds one numeric input for a Revit document and keeps a matching value in Revit internal units.
 * The constructor picks a converter from the document's display unit system and an optional metric
 * unit type, and takes the unit type and the hint text from that converter. Each change of
 * UserInputTypeDouble runs a callback that converts the value's string form through the converter.
 * The callback stores the result in ValueInternalUnit and any error text in ErrorMessage.
 */
using GarbeRen.Revit.Converter;
using System.Windows;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit.ViewModels
{
    public class UnitViewModel : DependencyObject
    {
        /// <summary>
        /// The change callback reads this on every input change, so it must be set before
        /// UserInputTypeDouble changes; the constructor assigns it first.
        /// </summary>
        public Document doc;
        private readonly IUnitConverter converterUnit;

        /// <summary>
        /// Only this property has a change callback; setting UserInputTypeString triggers no
        /// conversion here.
        /// </summary>
        public static DependencyProperty UserInputTypeDoubleProperty =
            DependencyProperty.Register("UserInputTypeDouble", typeof(double), typeof(UnitViewModel),
                new FrameworkPropertyMetadata(new PropertyChangedCallback(OnUserInputTypeDoubleChanged)));

        public static DependencyProperty UserInputTypeStringProperty =
            DependencyProperty.Register("UserInputTypeString", typeof(string), typeof(UnitViewModel));

        public static DependencyProperty ErrorMessageProperty =
            DependencyProperty.Register("ErrorMessage", typeof(string), typeof(UnitViewModel));

        public static DependencyProperty HintProperty =
            DependencyProperty.Register("Hint", typeof(string), typeof(UnitViewModel));

        public static DependencyProperty ValueInternalUnitProperty =
            DependencyProperty.Register("ValueInternalUnit", typeof(double), typeof(UnitViewModel));

        public static DependencyProperty UnitTypeProperty =
            DependencyProperty.Register("UnitType", typeof(ForgeTypeId), typeof(UnitViewModel));

        public double UserInputTypeDouble
        {
            get => (double)GetValue(UserInputTypeDoubleProperty);
            set => SetValue(UserInputTypeDoubleProperty, value);
        }

        public string UserInputTypeString
        {
            get => (string)GetValue(UserInputTypeStringProperty);
            set => SetValue(UserInputTypeStringProperty, value);
        }

        public string ErrorMessage
        {
            get => (string)GetValue(ErrorMessageProperty);
            set => SetValue(ErrorMessageProperty, value);
        }

        public string Hint
        {
            get => (string)GetValue(HintProperty);
            set => SetValue(HintProperty, value);
        }

        public double ValueInternalUnit
        {
            get => (double)GetValue(ValueInternalUnitProperty);
            set => SetValue(ValueInternalUnitProperty, value);
        }

        public ForgeTypeId UnitType
        {
            get => (ForgeTypeId)GetValue(UnitTypeProperty);
            set => SetValue(UnitTypeProperty, value);
        }

        private static void OnUserInputTypeDoubleChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var unitViewModel = (UnitViewModel)d;

            var displayUnit = unitViewModel.doc.DisplayUnitSystem;

            var errorMessage = "";
            // The converter receives the current internal value by ref. On success and on failure
            // alike, whatever it leaves there is stored back; success clears the error text, and
            // failure sets it to the converter's message.
            double resultInternalUnit = unitViewModel.ValueInternalUnit;
            if (unitViewModel.converterUnit.ConvertToInternalUnit(unitViewModel.doc, unitViewModel.UserInputTypeDouble.ToString(), ref resultInternalUnit, ref errorMessage))
            {
                unitViewModel.ValueInternalUnit = resultInternalUnit;
                unitViewModel.ErrorMessage = "";
            }
            else
            {
                unitViewModel.ValueInternalUnit = resultInternalUnit;
                unitViewModel.ErrorMessage = errorMessage;
            }
        }

        public UnitViewModel(Document document, ForgeTypeId metricUnitType = null)
        {
            this.doc = document;
            this.UserInputTypeString = "";

            // The converter choice depends on the display unit system and on metricUnitType, which
            // may be null.
            this.converterUnit = UnitConverterFactory.CreateConverter(doc.DisplayUnitSystem, metricUnitType);
            this.UnitType = this.converterUnit.UnitType;

            // UserInputTypeDouble keeps its default 0, so the change callback does not fire during
            // construction.
            this.ValueInternalUnit = 0;
            this.Hint = this.converterUnit.FormatHint;
        }
    }
}
