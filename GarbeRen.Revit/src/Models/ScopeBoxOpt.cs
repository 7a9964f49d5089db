using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.EntityDao;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Views;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace GarbeRen.Revit.Models
{
    /// <summary>
    /// Option for one scope box: its conditions, plus plain fields for the views, elements, area
    /// and bounding box that go with it.
    /// </summary>
    public class ScopeBoxOpt:DependencyObject
    {
        public EditScopeBoxOptHandler? m_Handler;
        public ExternalEvent? m_ExEvent;

        public static DependencyProperty ConditionsProperty = DependencyProperty.Register("Conditions", typeof(ObservableCollection<ScopeBoxOptCond>), typeof(ScopeBoxOpt));
        public ObservableCollection<ScopeBoxOptCond> Conditions
        {
            get => (ObservableCollection<ScopeBoxOptCond>)GetValue(ConditionsProperty);
            set => SetValue(ConditionsProperty, value);
        }

        public List<Autodesk.Revit.DB.View> Views;

        public double Area;

        public List<Element> Elems;

        public static DependencyProperty ScopeBoxProperty = DependencyProperty.Register("ScopeBox", typeof(Element), typeof(ScopeBoxOpt));
        public Element ScopeBox
        {
            get => (Element)GetValue(ScopeBoxProperty);
            set => SetValue(ScopeBoxProperty, value);
        }

        public BoundingBoxXYZ bb;

        public bool isParent;

        /// <summary>
        /// True when another scope box's extents strictly enclose this one in X and Y; Z is
        /// ignored. Boxes that share an edge or are the same size do not count. Returns at the
        /// first enclosing box found.
        /// </summary>
        public static bool IsChildScopeBox(Element scopeBox, IEnumerable<Element> allScopeBoxes)
        {
            // Passing null asks for the model-space box rather than one tied to a view.
            BoundingBoxXYZ bounds = scopeBox.get_BoundingBox(null);

            if (bounds == null)
            {
                return false; // No bounding box, can't compare
            }

            foreach (Element other in allScopeBoxes)
            {
                if (other.Id == scopeBox.Id)
                    continue; // Skip itself

                BoundingBoxXYZ otherBounds = other.get_BoundingBox(null);
                if (otherBounds == null)
                    continue;

                // Check if bounds is completely inside otherBounds
                if (bounds.Min.X > otherBounds.Min.X &&
                    bounds.Min.Y > otherBounds.Min.Y &&
                    bounds.Max.X < otherBounds.Max.X &&
                    bounds.Max.Y < otherBounds.Max.Y)
                {
                    return true; // This scopeBox is inside another
                }
            }

            return false; // Not inside any other scope box
        }

        /// <summary>
        /// Starts with one condition holding an empty rule, so a new option never has an empty
        /// Conditions list.
        /// </summary>
        public ScopeBoxOpt()
        {
            Conditions = new ObservableCollection<ScopeBoxOptCond>();
            Conditions.Add(new ScopeBoxOptCond(this, ""));
            Views = new List<Autodesk.Revit.DB.View>();
            Elems = new List<Element>();
            isParent = false;

        }
    }

    /// <summary>
    /// One labelled arc from xyzFrom to xyzTo, tied to four reference planes, with Rule as its
    /// label text.
    /// </summary>
    public class ScopeBoxOptCond : DependencyObject
    {
        public ReferencePlane FromPlane1;
        public ReferencePlane FromPlane2;
        public ReferencePlane ToPlane1;
        public ReferencePlane ToPlane2;
        public XYZ xyzFrom;
        public XYZ xyzTo;



        public static DependencyProperty ScopeBoxOptProperty = DependencyProperty.Register("ScopeBoxOpt", typeof(ScopeBoxOpt), typeof(ScopeBoxOptCond));
        public ScopeBoxOpt ScopeBoxOpt
        {
            get => (ScopeBoxOpt)GetValue(ScopeBoxOptProperty);
            set => SetValue(ScopeBoxOptProperty, value);
        }

        public static DependencyProperty RuleProperty = DependencyProperty.Register("Rule", typeof(string), typeof(ScopeBoxOptCond));
        public string Rule
        {
            get => Conversions.ToString(GetValue(RuleProperty));
            set => SetValue(RuleProperty, value);
        }

        public static DependencyProperty FromPlanesSetProperty = DependencyProperty.Register("FromPlanesSet", typeof(bool), typeof(ScopeBoxOptCond));
        public bool FromPlanesSet
        {
            get => Conversions.ToBoolean(GetValue(FromPlanesSetProperty));
            set => SetValue(FromPlanesSetProperty, value);
        }

        public static DependencyProperty ToPlanesSetProperty = DependencyProperty.Register("ToPlanesSet", typeof(bool), typeof(ScopeBoxOptCond));
        public bool ToPlanesSet
        {
            get => Conversions.ToBoolean(GetValue(ToPlanesSetProperty));
            set => SetValue(ToPlanesSetProperty, value);
        }

        public bool HasValidPlanes()
        {
            Logger.LogDebug($"{nameof(ScopeBoxOptCond)}.{nameof(HasValidPlanes)}");
            
            // A deleted plane stays non-null but reports IsValidObject as false, so both checks
            // are needed.
            ReferencePlane[] planes = new[] { FromPlane1, FromPlane2, ToPlane1, ToPlane2 };
            return planes.All(p => p != null && p.IsValidObject);
        }

        public bool ShouldReverseArcDirection(BoundingBoxXYZ bb)
        {
            Logger.LogDebug($"{nameof(ScopeBoxOptCond)}.{nameof(ShouldReverseArcDirection)}");
            
            // The tuple is deconstructed by position: xTopAtY receives the left flag and
            // xBottomAtX receives the right flag.
            var (yTopAtX, yBottomAtX, xTopAtY, xBottomAtX) = GetFromPointPosition(bb);

            // The angle arrives as a whole number of degrees from 0 to 360.
            double angle = GetAngleBetweenPoints();

            // Case 1: angle is 0–45 or 315–360 → Nearest to yBottom
            if ((angle <= 45 || (angle >= 315 && angle <= 360)) && yBottomAtX)
                return true;

            // Case 2: angle is 45–135 → Nearest to xBottom
            if ((angle > 45 && angle < 135) && xBottomAtX)
                return true;

            // Case 3: angle is 135–225 → Nearest to yTop
            if ((angle >= 135 && angle <= 225) && yTopAtX)
                return true;

            // Case 4: angle is 225–315 → Nearest to xTop
            if ((angle > 225 && angle < 315) && xTopAtY)
                return true;

            return false;
        }


        /// <summary>
        /// Determines the position of the 'xyzFrom' point relative to the edges of a bounding box.
        /// </summary>
        /// <param name="bb">The 3D bounding box to evaluate against. Cannot be null.</param>
        /// <returns>A tuple containing four Boolean values: 
        /// 
        /// 1. 'yTopAtX' indicates if the 'xyzFrom' point is closer to the top edge.
        /// 2. 'yBottomAtX' indicates if the 'xyzFrom' point is closer to the bottom edge.
        /// 3. 'xTopAtY' indicates if the 'xyzFrom' point is closer to the left edge.
        /// 4. 'xBottomAtX' indicates if the 'xyzFrom' point is closer to the right edge.
        /// </returns>
        public (bool yParallelToX, bool notYParallelToX, bool xParallelToY, bool notXParallelToY) GetFromPointPosition(BoundingBoxXYZ bb)
        {
            Logger.LogDebug($"{nameof(ScopeBoxOptCond)}.{nameof(GetFromPointPosition)}");
            
            if (bb is null)
                throw new ArgumentNullException(nameof(bb));
            
            // We'll treat the bounding box as our box; we want to see if (xFrom, yFrom)
            // is closer to the bounding box's Max in X (i.e., "Right") than the bounding box's Min in X ("Left").
            // Likewise for Y.

            bool topAtX = false;
            // A tie keeps these defaults, so a point exactly midway counts as bottom and as left.
            // The two flags in each pair are always opposite.
            bool bottomAtX = true;
            bool leftAtY = true;
            bool rightAtY = false;

            // Example: with Min.Y 0, Max.Y 10 and xyzFrom.Y 7, the test is 3 < 7, so the point
            // counts as top.
            if ((bb.Max.Y - xyzFrom.Y) < (xyzFrom.Y - bb.Min.Y))
            {
                topAtX = true;
                bottomAtX = false;
            }

            if ((bb.Max.X - xyzFrom.X) < (xyzFrom.X - bb.Min.X))
            {
                rightAtY = true;
                leftAtY = false;
            }

            return (topAtX, bottomAtX, leftAtY, rightAtY);
        }



        public double GetAngleBetweenPoints()
        {
            Logger.LogDebug($"{nameof(ScopeBoxOptCond)}.{nameof(GetAngleBetweenPoints)}");

            if (xyzFrom == null || xyzTo == null)
                throw new InvalidOperationException("xyzFrom and xyzTo must be set before calculating the angle.");

            // Atan2 gives -180 to 180 degrees, and negative values are shifted by 360 to give 0–360.
            // Example: from (0,0) to (0,-1) gives -90, which is returned as 270.
            double angleRad = Math.Atan2(xyzTo.Y - xyzFrom.Y, xyzTo.X - xyzFrom.X);
            double angle = angleRad * 180.0 / Math.PI;

            // Round and normalize to positive degrees
            angle = Math.Round(angle);
            if (angle < 0) angle += 360;

            return angle;
        }



        /// <summary>
        /// Creates elements, so it needs an open transaction on doc. Returns false without any
        /// change when a plane is missing or deleted, an endpoint is unset, or the endpoints
        /// coincide.
        /// </summary>
        public bool TryCreateArcAndLabel(
                Document doc,
                View v,
                BoundingBoxXYZ bb,
                ElementId OptLabelTextTypeId,
                GraphicsStyle OptLabelLineStyle,
                SchemaDto schem)
        {
            Logger.LogDebug($"{nameof(ScopeBoxOptCond)}.{nameof(TryCreateArcAndLabel)}");
            
            var p1 = xyzFrom;
            var p2 = xyzTo;
            if (!HasValidPlanes())
                return false;
            // Endpoints are compared by their formatted text, so points that print the same count
            // as coincident. A three-point arc needs distinct ends.
            if (p1 == null || p2 == null || p1.ToString() == p2.ToString())
                return false;

            // Together with the negation below, the bulge is flipped exactly when
            // ShouldReverseArcDirection returns true.
            bool reverse = !ShouldReverseArcDirection(bb);

            var dx = p2.X - p1.X;
            var dy = p2.Y - p1.Y;
            var dist = Math.Sqrt((double)(dx * dx + dy * dy));


            var angle = GetAngleBetweenPoints();

            // Adding 90 degrees turns the chord direction into its perpendicular, so the third
            // point sits off the chord midpoint by about a quarter of the chord length.
            angle += 90;


            // Example: a chord of 8 along X has angle 90 after the shift, so the Y offset is 2 ×
            // 1.1 = 2.2 and the X offset is about 0.
            var sideYOrthog = (dist / 4) * 1.1 * Math.Sin(angle * Math.PI / 180);
            var sideXOrthog = (dist / 4) / 1.1 * Math.Cos(angle * Math.PI / 180);

            var midX = (p1.X + p2.X) / 2;
            var midY = (p1.Y + p2.Y) / 2;

            if (!reverse)
            {
                sideYOrthog = -sideYOrthog;
                sideXOrthog = -sideXOrthog;

            }
            // When both offsets round to the same nonzero whole number, the Y offset is dropped and only
            // the X shift remains.
            if (Math.Round(sideXOrthog) != 0 && Math.Round(sideYOrthog) == Math.Round(sideXOrthog)) sideYOrthog = 0;

            // The third point lies at Z 0 regardless of the endpoint heights.
            var midPoint = new XYZ((double)(midX + sideXOrthog), (double)(midY + sideYOrthog), 0.0);

            var arc = Arc.Create(p1, p2, midPoint);
            var newArc = (DetailArc)doc.Create.NewDetailCurve(v, arc);
            var oEl = ElementDaoFactory.Create(newArc);
            if (OptLabelLineStyle is not null)
                newArc.LineStyle = OptLabelLineStyle;

            // The arc is stamped with an entity built from schem. The label note also gets schem
            // and sits at the arc's third point, centred and bottom-aligned.
            oEl.SetEntity(EntityDaoFactory.CreateFromSchema(schem));
                    
            OptionLabelTools.CreateOptionLabelTextNote(doc, midPoint, Rule, OptLabelTextTypeId, HorizontalTextAlignment.Center, TextAlignFlags.TEF_ALIGN_BOTTOM, 0.0, schem);
            return true;
        }

        public ScopeBoxOptCond(ScopeBoxOpt sbo, string r= "")
        {
            ScopeBoxOpt = sbo;
            Rule = r;

        }
    }

}
