/*
 * Holds one measurement that the user enters for a Revit document, together with its value in
 * Revit internal units. The constructor picks a converter from the document's display unit system
 * and an optional metric unit type, and takes the unit type and input hint from that converter.
 * Whenever UserInputTypeDouble changes, a static callback turns the number into text and passes it
 * to the converter. The callback stores the converted result in ValueInternalUnit and puts the
 * converter's message in ErrorMessage when conversion fails. UserInputTypeString is only
 * initialized to an empty string here.
 */
using Autodesk.Revit.DB;
using GarbeRen.Revit.Helpers;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Windows;


namespace GarbeRen.Revit.ViewModels
{
    public class UnitViewModel : DependencyObject
    {
        /// <summary>
        /// The change callback reads this field, so it must be set before UserInputTypeDouble
        /// changes; the constructor assigns it first.
        /// </summary>
        public Document doc;
        private readonly IUnitConverter converterUnit;

        #region properties


        /// <summary>
        /// The default is 0, and the callback runs only when the value actually changes, so setting
        /// 0 on a new instance does not trigger a conversion.
        /// </summary>
        public static DependencyProperty UserInputTypeDoubleProperty =
            DependencyProperty.Register("UserInputTypeDouble", typeof(double), typeof(UnitViewModel),
                new FrameworkPropertyMetadata(OnUserInputTypeDoubleChanged));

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
            get { return (double)this.GetValue(UserInputTypeDoubleProperty); }
            set { this.SetValue(UserInputTypeDoubleProperty, value); }
        }

        public string UserInputTypeString
        {
            get { return (string)this.GetValue(UserInputTypeStringProperty); }
            set { this.SetValue(UserInputTypeStringProperty, value); }
        }

        public string ErrorMessage
        {
            get { return (string)this.GetValue(ErrorMessageProperty); }
            set { this.SetValue(ErrorMessageProperty, value); }
        }

        public string Hint
        {
            get { return (string)this.GetValue(HintProperty); }
            set { this.SetValue(HintProperty, value); }
        }

        public double ValueInternalUnit
        {
            get { return (double)this.GetValue(ValueInternalUnitProperty); }
            set { this.SetValue(ValueInternalUnitProperty, value); }
        }

        public ForgeTypeId UnitType
        {
            get { return (ForgeTypeId)this.GetValue(UnitTypeProperty); }
            set { this.SetValue(UnitTypeProperty, value); }
        }


        #endregion properties

        #region methods

        #region OnPropertyChanged
        /// <summary>
        /// Passes the current ValueInternalUnit by ref and writes back whatever the converter
        /// leaves there, whether or not the conversion succeeded.
        /// </summary>
        private static void OnUserInputTypeDoubleChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var ViewModel = (UnitViewModel)d;
            DisplayUnit newUnit = ViewModel.doc.DisplayUnitSystem;
            string errorMessage = "";
            double valueInternalUnit = ViewModel.ValueInternalUnit;
            bool result = ViewModel.converterUnit.ConvertToInternalUnit(
                ViewModel.doc, Conversions.ToString(ViewModel.UserInputTypeDouble), ref valueInternalUnit, ref errorMessage);
            ViewModel.ValueInternalUnit = valueInternalUnit;
            // A successful conversion clears any earlier error; a failed one shows the converter's
            // message.
            if (result)
                ViewModel.ErrorMessage = "";
            else
            {
                ViewModel.ErrorMessage = errorMessage;
            }

        }
        #endregion OnPropertyChanged


        #endregion methods
        /// <summary>
        /// A null metricUnitType is passed straight through to the factory.
        /// </summary>
        public UnitViewModel(Document document, ForgeTypeId? metricUnitType = null)
        {
            doc = document;
            UserInputTypeString = "";

            // The converter is created before UnitType and Hint are read from it, and before any
            // input can reach the change callback.
            converterUnit = UnitConverterFactory.CreateConverter(doc.DisplayUnitSystem, metricUnitType);

            UnitType = converterUnit.UnitType;

            // UserInputTypeDouble is left at its default 0, so the stored internal value starts at
            // 0 without running the converter.
            ValueInternalUnit = 0;
            Hint = converterUnit.FormatHint;
        }
    }
}
