/*
 * Describes a transform option for an element as an ordered list of TransformOptCond rows. Each
 * row combines a translate flag with X, Y and Z values, a rotate flag with an angle and an
 * optional pair of reference planes, a mirror flag with an optional plane, and a copy flag.
 * FindDuplicate returns an equivalent option already present in a list. The constructor seeds one
 * blank condition whose unit values are built from the document.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;

using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

using System.Windows;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Models
{
    public class TransformOpt : ObjectOptBase
    {
        public EditTransOptHandler m_Handler;
        public ExternalEvent m_ExEvent;

        #region Condition
        public ObservableCollection<TransformOptCond> Conditions
        {
            get { return (ObservableCollection<TransformOptCond>)GetValue(ConditionsProperty); }
            set { SetValue(ConditionsProperty, value); }
        }
        // Using a DependencyProperty as the backing store for Conditions. This enables animation, styling, binding, etc...
        public static DependencyProperty ConditionsProperty =
            DependencyProperty.Register("Conditions", typeof(ObservableCollection<TransformOptCond>), typeof(TransformOpt));
        #endregion

        /// <summary>
        /// Works like the text option search. It returns the first option in DistinctOpts with the
        /// same number of conditions, each equal to this option's condition at the same index. When
        /// doc is given, OptionLabelTools.GroupInPlaceOptionLabels must also accept both elements.
        /// Otherwise it returns null.
        /// </summary>
        public TransformOpt FindDuplicate(List<TransformOpt> DistinctOpts, Document doc = null, ProjectSettings ps = null )
        {
            Logger.LogDebug(string.Format("{0}.{1}", "TransformOpt", "FindDuplicate"), null);
            if (ps == null) ps = new ProjectSettings(); 
            foreach (TransformOpt chkOpt in DistinctOpts)
            {
                if (chkOpt.Conditions.Count == this.Conditions.Count)
                {
                    bool result = true;
                    for (int i = 0; i <= chkOpt.Conditions.Count - 1; i++)
                    {
                        TransformOptCond chkTransformCond = chkOpt.Conditions[i];
                        TransformOptCond ji = this.Conditions[i];
                        // Offsets and the angle are compared with exact double equality, so 1.0
                        // and 1.0000001 differ. The plane flags must also agree here before the
                        // plane ids are looked at below.
                        if (!(chkTransformCond.Rule.ToLower() == ji.Rule.ToLower() &&
                            chkTransformCond.Translate == ji.Translate &&
                            chkTransformCond.X.UserInputTypeDouble == ji.X.UserInputTypeDouble &&
                            chkTransformCond.Y.UserInputTypeDouble == ji.Y.UserInputTypeDouble &&
                            chkTransformCond.Z.UserInputTypeDouble == ji.Z.UserInputTypeDouble &&
                            chkTransformCond.Rotate == ji.Rotate &&
                            chkTransformCond.RotateAngle == ji.RotateAngle &&
                            chkTransformCond.Mirror == ji.Mirror &&
                            chkTransformCond.Copy == ji.Copy &&
                            chkTransformCond.RotatePlanesSet == ji.RotatePlanesSet &&
                            chkTransformCond.MirrorPlaneSet == ji.MirrorPlaneSet))
                        {
                            result = false;
                            break;
                        }
                        // Rotation planes match as an unordered pair. For example, ids (10, 20)
                        // equal (20, 10) but do not equal (10, 30).
                        if (chkTransformCond.RotatePlanesSet && ji.RotatePlanesSet)
                            if ( !(chkTransformCond.RotatePlane1.Id.Value == ji.RotatePlane1.Id.Value &&
                                chkTransformCond.RotatePlane2.Id.Value == ji.RotatePlane2.Id.Value) &&
                                !(chkTransformCond.RotatePlane1.Id.Value == ji.RotatePlane2.Id.Value &&
                                chkTransformCond.RotatePlane2.Id.Value == ji.RotatePlane1.Id.Value)
                                )
                            {
                                result = false;
                                break;
                            }
                        // The mirror plane is compared by element id value, and only when both
                        // conditions have their mirror plane flag set.
                        if (chkTransformCond.MirrorPlaneSet && ji.MirrorPlaneSet &&
                            chkTransformCond.MirrorPlane.Id.Value != ji.MirrorPlane.Id.Value)
                        {
                            result = false;
                            break;
                        }
                        
                        
                    }
                    if (result == true)
                    {
                        if (doc == null || OptionLabelTools.GroupInPlaceOptionLabels(doc, ps, this.Elem, chkOpt.Elem))
                            {
                                return chkOpt;
                            }
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// The document is passed on so that the first condition can build its X, Y and Z unit
        /// values.
        /// </summary>
        public TransformOpt(
            Document doc )
            {
            Conditions = new ObservableCollection<TransformOptCond>
                {
                    new TransformOptCond(this, doc, "")
                };
        }
    }
}
