/*
 * Models a transform option as an ordered list of conditions, tied to the element held in Elem by
 * the base class. FindDuplicate looks for another option whose conditions agree at every index. It
 * compares flags, offsets and angle, and also reference plane identity once planes are set. As
 * with text options, a given document adds a final check through
 * OptionLabelTools.GroupInPlaceOptionLabels. The constructor needs a document because the seed
 * condition builds unit view models from it.
 */
using System.Windows;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.Common.Models;

namespace GarbeRen.Revit.Models
{
    public class TransformOpt : ObjectOptBase
    {
        public EditTransOptHandler m_Handler;
        public ExternalEvent m_ExEvent;
        #region Properties
        public ObservableCollection<TransformOptCond> Conditions
        {
            get { return (ObservableCollection<TransformOptCond>)GetValue(ConditionsProperty); }
            set { SetValue(ConditionsProperty, value); }
        }
        public static DependencyProperty ConditionsProperty =
            DependencyProperty.Register(nameof(Conditions), typeof(ObservableCollection<TransformOptCond>), typeof(TransformOpt));
        #endregion

        /// <summary>
        /// Rule is compared ignoring case. X, Y and Z are compared by their UserInputTypeDouble
        /// values, and RotateAngle by exact double equality, so 90 and 90.0000001 differ. A null ps
        /// is replaced by a fresh ProjectSettings, and an empty list returns null.
        /// </summary>
        public TransformOpt? FindDuplicate(List<TransformOpt> DistinctOpts, Document? doc = null, ProjectSettings? ps = null)
        {
            Logger.LogDebug($"{nameof(TransformOpt)}.{nameof(FindDuplicate)}");
            ps ??= new ProjectSettings();
            foreach (var opt in DistinctOpts)
            {
                if (opt.Conditions.Count == Conditions.Count)
                {
                    bool match = true;
                    for (int i = 0; i < opt.Conditions.Count; i++)
                    {
                        var optCond = opt.Conditions[i];
                        var condition = Conditions[i];
                        if (optCond.Rule.ToLower() != condition.Rule.ToLower() ||
                            optCond.Translate != condition.Translate ||
                            optCond.X.UserInputTypeDouble != condition.X.UserInputTypeDouble ||
                            optCond.Y.UserInputTypeDouble != condition.Y.UserInputTypeDouble ||
                            optCond.Z.UserInputTypeDouble != condition.Z.UserInputTypeDouble ||
                            optCond.Rotate != condition.Rotate ||
                            optCond.RotateAngle != condition.RotateAngle ||
                            optCond.Mirror != condition.Mirror ||
                            optCond.Copy != condition.Copy ||
                            optCond.RotatePlanesSet != condition.RotatePlanesSet ||
                            optCond.MirrorPlaneSet != condition.MirrorPlaneSet)
                        {
                            match = false;
                            break;
                        }
                        // The earlier check has already required both RotatePlanesSet flags to be
                        // equal, so this block runs only when both are true. The two planes form
                        // an unordered pair. Ids (10, 20) match (10, 20) or (20, 10), but not (10,
                        // 30).
                        if ( optCond.RotatePlanesSet && condition.RotatePlanesSet )
                        {
                            if ((optCond.RotatePlane1.Id.Value != condition.RotatePlane1.Id.Value ||
                                 optCond.RotatePlane2.Id.Value != condition.RotatePlane2.Id.Value) &&
                                (optCond.RotatePlane1.Id.Value != condition.RotatePlane2.Id.Value ||
                                 optCond.RotatePlane2.Id.Value != condition.RotatePlane1.Id.Value))
                            {
                                match = false;
                                break;
                            }
                        }
                        // Mirror planes have no pairing, so they must share the same element id
                        // exactly.
                        if ( optCond.MirrorPlaneSet && condition.MirrorPlaneSet )
                        {
                            if ( optCond.MirrorPlane.Id.Value != condition.MirrorPlane.Id.Value )
                            {
                                match = false;
                                break;
                            }
                        }
                    }
                    // Without a document the first full match is returned. With one, a rejected
                    // grouping lets the loop go on to later options.
                    if (match)
                        if ( doc == null || OptionLabelTools.GroupInPlaceOptionLabels(doc, ps, Elem, opt.Elem) )
                            return opt;
                }
            }
            return null;
        }

        /// <summary>
        /// Starts with a single condition whose rule is empty.
        /// </summary>
        public TransformOpt(Document doc)
        {
            Conditions = new ObservableCollection<TransformOptCond>();
            Conditions.Add(new TransformOptCond(this, doc));
        }
    }
}
