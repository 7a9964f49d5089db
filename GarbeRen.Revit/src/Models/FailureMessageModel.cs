using Autodesk.Revit.DB;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    /// <summary>
    /// A captured FailureMessage. Raw element ids are kept separately from the resolved elements,
    /// so the record still holds them when an element can no longer be found.
    /// </summary>
    public class FailureMessageModel : DependencyObject
    {
        /// <summary> Severity dependency property. </summary>
        public static DependencyProperty SeverityProperty = DependencyProperty.Register("Severity", typeof(string), typeof(FailureMessageModel)) ;

        /// <summary> <inheritdoc cref="Severity"/> </summary>
        public string Severity
        {
            get { return System.Convert.ToString(GetValue(SeverityProperty)) ; }
            set { SetValue(SeverityProperty, value) ; }
        }

        /// <summary> Default Resolution dependency property. </summary>
        public static DependencyProperty DefaultResolutionProperty = DependencyProperty.Register("DefaultResolution", typeof(string), typeof(FailureMessageModel)) ;

        /// <summary> <inheritdoc cref="DefaultResolution"/> </summary>
        public string DefaultResolution
        {
            get { return System.Convert.ToString(GetValue(DefaultResolutionProperty)) ; }
            set { SetValue(DefaultResolutionProperty, value) ; }
        }

        /// <summary> Description dependency property. </summary>
        public static DependencyProperty DescriptionProperty = DependencyProperty.Register("Description", typeof(string), typeof(FailureMessageModel)) ;

        /// <summary> <inheritdoc cref="Description"/> </summary>
        public string Description
        {
            get { return System.Convert.ToString(GetValue(DescriptionProperty)) ; }
            set { SetValue(DescriptionProperty, value) ; }
        }

        /// <summary> Failing Elements dependency property. </summary>
        public static DependencyProperty FailingElementsProperty = DependencyProperty.Register("FailingElements", typeof(ObservableCollection<ElementModel>), typeof(FailureMessageModel)) ;

        /// <summary> <inheritdoc cref="FailingElements"/> </summary>
        public ObservableCollection<ElementModel> FailingElements
        {
            get { return (ObservableCollection<ElementModel>)GetValue(FailingElementsProperty) ; }
            set { SetValue(FailingElementsProperty, value) ; }
        }

        /// <summary> A list of element ids failing the rule. This helps us track the failure even when the rules change but the element ids don't. </summary>
        public List<long> FailingElementIds ;

        /// <summary> Additional Elements dependency property. </summary>
        public static DependencyProperty AdditionalElementsProperty = DependencyProperty.Register("AdditionalElements", typeof(ObservableCollection<Element>), typeof(FailureMessageModel)) ;

        /// <summary> <inheritdoc cref="AdditionalElements"/> </summary>
        public ObservableCollection<Element> AdditionalElements
        {
            get { return (ObservableCollection<Element>)GetValue(AdditionalElementsProperty) ; }
            set { SetValue(AdditionalElementsProperty, value) ; }
        }

        /// <summary> additional element ids to support troubleshooting. This helps us track the failure even when the rules change but the element ids don't. </summary>
        public List<long> AdditionalElementIds ;

        public string Id ;

        /// <summary>
        /// This constructor leaves Id null. Only the capturing constructor assigns one.
        /// </summary>
        public FailureMessageModel()
        {
            Severity = "" ;
            DefaultResolution = "" ;
            Description = "" ;

            FailingElementIds = new List<long>() ;
            AdditionalElementIds = new List<long>() ;

            FailingElements = new ObservableCollection<ElementModel>() ;
            AdditionalElements = new ObservableCollection<Element>() ;
        }

        public FailureMessageModel(Document doc, FailureMessage fm)
        {
            // A new Guid is made on every capture, so the same warning captured twice gets two
            // different Ids.
            Id = System.Guid.NewGuid().ToString() ;
            Severity = fm.GetSeverity().ToString() ;
            // The default resolution caption is read only when the message has resolutions.
            // Otherwise it stays an empty string.
            if (fm.HasResolutions())
                DefaultResolution = fm.GetDefaultResolutionCaption() ;
            else
                DefaultResolution = "" ;

            Description = fm.GetDescriptionText() ;

            FailingElementIds = new List<long>() ;
            AdditionalElementIds = new List<long>() ;

            FailingElements = new ObservableCollection<ElementModel>() ;

            foreach (ElementId failing_element_id in fm.GetFailingElements())
            {
                // The id is stored before the lookup. An id whose element is missing from the
                // document stays in FailingElementIds but gets no FailingElements entry, so the
                // two counts can differ.
                FailingElementIds.Add(failing_element_id.Value) ;

                Element fe = doc.GetElement(failing_element_id) ;

                if (fe is null)
                    continue ;

                FailingElements.Add(new ElementModel(fe)) ;
            }

            AdditionalElements = new ObservableCollection<Element>() ;

            foreach (ElementId additional_element_id in fm.GetAdditionalElements())
            {
                AdditionalElementIds.Add(additional_element_id.Value) ;

                Element fe = doc.GetElement(additional_element_id) ;

                if (fe is null)
                    continue ;

                // Additional elements are kept as plain Element objects, while failing ones are
                // wrapped in ElementModel.
                AdditionalElements.Add(fe) ;
            }
        }
    }
}
