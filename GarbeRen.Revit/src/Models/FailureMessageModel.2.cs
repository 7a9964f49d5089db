/*
 * Turns a Revit FailureMessage into a bindable record for display: severity, default resolution
 * caption, description and the elements involved. Element ids are kept as raw long values, and the
 * matching elements are looked up in the document separately. Because of that, the id lists and
 * the element collections can differ in length. The parameterless constructor gives an empty
 * record.
 */
using Autodesk.Revit.DB;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;

namespace GarbeRen.Revit.Models
{
    public class FailureMessageModel : DependencyObject
    {
        /// <summary>
        /// Every id the message reports, including ids that no longer resolve to an element in the
        /// document.
        /// </summary>
        public List<long> FailingElementIds;
        public List<long> AdditionalElementIds;
        /// <summary>
        /// The document constructor assigns a fresh GUID, so two models built from the same message
        /// get different ids. The parameterless constructor leaves it null.
        /// </summary>
        public string Id;

        public static DependencyProperty SeverityProperty =
            DependencyProperty.Register(
                "Severity",
                typeof(string),
                typeof(FailureMessageModel));

        public String Severity
        {
            get { return (String)GetValue(SeverityProperty); }
            set { SetValue(SeverityProperty, value); }
        }

        public static DependencyProperty DefaultResolutionProperty =
            DependencyProperty.Register(
                "DefaultResolution",
                typeof(string),
                typeof(FailureMessageModel));

        public String DefaultResolution
        {
            get { return (String)GetValue(DefaultResolutionProperty); }
            set { SetValue(DefaultResolutionProperty, value); }
        }

        public static DependencyProperty DescriptionProperty =
            DependencyProperty.Register(
                "Description",
                typeof(string),
                typeof(FailureMessageModel));

        public String Description
        {
            get { return (String)GetValue(DescriptionProperty); }
            set { SetValue(DescriptionProperty, value); }
        }

        public static DependencyProperty FailingElementsProperty =
                DependencyProperty.Register(
                    "FailingElements",
                    typeof(ObservableCollection<ElementModel>),
                    typeof(FailureMessageModel));

        public ObservableCollection<ElementModel> FailingElements
        {
            get { return (ObservableCollection<ElementModel>)GetValue(FailingElementsProperty); }
            set { SetValue(FailingElementsProperty, value); }
        }

        public static DependencyProperty AdditionalElementsProperty =
                DependencyProperty.Register(
                    "AdditionalElements",
                    typeof(ObservableCollection<Element>),
                    typeof(FailureMessageModel));

        /// <summary>
        /// Holds raw Elements, unlike FailingElements, which wraps each element in an ElementModel.
        /// </summary>
        public ObservableCollection<Element> AdditionalElements
        {
            get { return (ObservableCollection<Element>)GetValue(AdditionalElementsProperty); }
            set { SetValue(AdditionalElementsProperty, value); }
        }

        public FailureMessageModel()
        {
            Severity = "";
            DefaultResolution = "";
            Description = "";
            FailingElementIds = new List<long>();
            AdditionalElementIds = new List<long>();
            FailingElements = new ObservableCollection<ElementModel>();
            AdditionalElements = new ObservableCollection<Element>();
        }

        /// <summary>
        /// The document is used only to resolve the failing and additional element ids.
        /// </summary>
        public FailureMessageModel(Document doc, FailureMessage fm)
        {
            Id = Guid.NewGuid().ToString();
            // Severity is stored as the enum name text.
            Severity = fm.GetSeverity().ToString();
            // The default caption is read only when the message has resolutions; otherwise an
            // empty string is kept.
            if (fm.HasResolutions()){
                DefaultResolution = fm.GetDefaultResolutionCaption();
            } else
            {
                DefaultResolution = "";
            }
            Description = fm.GetDescriptionText();

            FailingElementIds = new List<long>();
            AdditionalElementIds = new List<long>();
            FailingElements = new ObservableCollection<ElementModel>();
            foreach (ElementId eId in fm.GetFailingElements())
            {
                // The id is recorded before the lookup, so ids of elements missing from doc stay
                // in the list while the element itself is skipped. Example: three failing ids with
                // one deleted element give three ids and two ElementModels.
                FailingElementIds.Add(eId.Value);

                Element e = doc.GetElement(eId);
                if (e == null) continue;

                FailingElements.Add(new ElementModel(e));
            }

            AdditionalElements = new ObservableCollection<Element>();
            foreach (ElementId eId in fm.GetAdditionalElements())
            {
                AdditionalElementIds.Add(eId.Value);

                Element e = doc.GetElement(eId);
                if (e == null) continue;

                AdditionalElements.Add(e);
            }
        }
    }
}
