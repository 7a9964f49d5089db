using System.Windows;
using Autodesk.Revit.DB;
using GarbeRen.DataIsolation.DTOs;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Models;

/// <summary>
/// One labelled condition of a scope-box option. It draws a curved arrow from xyzFrom to xyzTo and
/// puts the Rule text at the arc's middle point.
/// </summary>
public class ScopeBoxOptCond : DependencyObject
{
    public ReferencePlane FromPlane1;
    public ReferencePlane FromPlane2;
    public ReferencePlane ToPlane1;
    public ReferencePlane ToPlane2;
    public XYZ xyzFrom;
    public XYZ xyzTo;

    public static DependencyProperty ScopeBoxOptProperty =
        DependencyProperty.Register("ScopeBoxOpt", typeof(ScopeBoxOpt), typeof(ScopeBoxOptCond));

    public static DependencyProperty RuleProperty =
        DependencyProperty.Register("Rule", typeof(string), typeof(ScopeBoxOptCond));

    public static DependencyProperty FromPlanesSetProperty =
        DependencyProperty.Register("FromPlanesSet", typeof(bool), typeof(ScopeBoxOptCond));

    public static DependencyProperty ToPlanesSetProperty =
        DependencyProperty.Register("ToPlanesSet", typeof(bool), typeof(ScopeBoxOptCond));


    public ScopeBoxOpt ScopeBoxOpt
    {
        get { return (ScopeBoxOpt)GetValue(ScopeBoxOptProperty); }
        set { SetValue(ScopeBoxOptProperty, value); }
    }

    public string Rule
    {
        get { return Conversions.ToString(GetValue(RuleProperty)); }
        set { SetValue(RuleProperty, value); }
    }

    public bool FromPlanesSet
    {
        get { return Conversions.ToBoolean(GetValue(FromPlanesSetProperty)); }
        set { SetValue(FromPlanesSetProperty, value); }
    }

    public bool ToPlanesSet
    {
        get { return Conversions.ToBoolean(GetValue(ToPlanesSetProperty)); }
        set { SetValue(ToPlanesSetProperty, value); }
    }

    /// <summary>
    /// Determines whether all four reference plane pairs are valid Revit elements.
    /// </summary>
    /// <returns>True if all planes exist and are valid; otherwise, false.</returns>
    public bool HasValidPlanes()
    {
        Logger.LogDebug($"{nameof(ScopeBoxOptCond)}.{nameof(HasValidPlanes)}");
        var planes = new[] { FromPlane1, FromPlane2, ToPlane1, ToPlane2 };

        return planes.All(p => p != null && p.IsValidObject);
    }

    /// <summary>
    /// Determines whether the direction of an arc between two points should be reversed
    /// based on its position relative to the bounding box of the scope box.
    /// </summary>
    /// <param name="bb">The bounding box of the scope box.</param>
    /// <returns>True if the arc direction should be reversed; otherwise, false.</returns>
    public bool ShouldReverseArcDirection(BoundingBoxXYZ bb)
    {
        Logger.LogDebug($"{nameof(ScopeBoxOptCond)}.{nameof(ShouldReverseArcDirection)}");
        var (Above, Below, Left, Right) = GetFromPointPosition(bb);

        var angle = GetAngleBetweenPoints();
        if ((angle <= 45 || (angle >= 315 && angle <= 360)) && Below)
            return true;
        if (angle > 45 && angle < 135 && Right)
            return true;
        if (angle >= 135 && angle <= 225 && Above)
            return true;
        if (angle > 225 && angle < 315 && Left)
            return true;

        return false;
    }

    /// <summary>
    /// Determines the position of a point (xyzFrom) relative to a bounding box.
    /// </summary>
    /// <param name="bb">The bounding box showing the scope box.</param>
    /// <returns>A tuple indicating whether the point is above, below, to the left, or to the right of the bounding box.</returns>
    public (bool Above, bool Below, bool Left, bool Right) GetFromPointPosition(BoundingBoxXYZ bb)
    {
        Logger.LogDebug($"{nameof(ScopeBoxOptCond)}.{nameof(GetFromPointPosition)}");
        if (bb is null) throw new ArgumentNullException(nameof(bb));

        var Above = false;
        var Below = true;
        var Right = true;
        var Left = false;

        // Compares the distance to each edge: a point nearer the top edge counts as above,
        // otherwise below. A tie counts as below, and as right for the X test.
        if (bb.Max.Y - xyzFrom.Y < xyzFrom.Y - bb.Min.Y)
        {
            Above = true;
            Below = false;
        }

        if (bb.Max.X - xyzFrom.X < xyzFrom.X - bb.Min.X)
        {
            Left = true;
            Right = false;
        }

        // The last two items are returned in the order (Right, Left) under the names (Left,
        // Right), and callers unpack them by position.
        return (Above, Below, Right, Left);
    }


    /// <summary>
    /// Calculates the angle between two points (xyzFrom and xyzTo) in degrees.
    /// </summary>
    /// <returns>The angle between two points in degrees (0 to 360)</returns>
    public double GetAngleBetweenPoints()
    {
        Logger.LogDebug($"{nameof(ScopeBoxOptCond)}.{nameof(GetAngleBetweenPoints)}");
        if (xyzFrom is null || xyzTo is null)
            throw new InvalidOperationException("xyzFrom and xyzTo must be set before calculating the angle.");

        // Negative results of Atan2 are shifted by 360 into 0 to 360; for example a result of -90
        // becomes 270.
        var angle = Math.Atan2(xyzTo.Y - xyzFrom.Y, xyzTo.X - xyzFrom.X);
        var angleInDegrees = angle * 180 / Math.PI;
        angleInDegrees = Math.Round(angleInDegrees);
        if (angleInDegrees < 0) angleInDegrees += 360;

        return angleInDegrees;
    }

    public bool TryCreateArcAndLabel(Document doc, View v, BoundingBoxXYZ bb, ElementId OptLabelTextTypeId, GraphicsStyle OptLabelLineStyle, GarbeRen.DataIsolation.DTOs.SchemaDto schem)
    {
        Logger.LogDebug($"{nameof(ScopeBoxOptCond)}.{nameof(TryCreateArcAndLabel)}");
        var start = xyzFrom;
        var end = xyzTo;

        if (!HasValidPlanes()) return false;

        // Equal points are compared by their string form, so points that round to the same text
        // count as the same; an arc cannot pass through two equal ends.
        if (start is null || end is null ||
            start.ToString() == end.ToString()) return false;

        // The arc bulges to the side opposite the one ShouldReverseArcDirection picks.
        var reverse = !ShouldReverseArcDirection(bb);

        var dx = end.X - start.X;
        var dy = end.Y - start.Y;

        var dist = Math.Sqrt(dx * dx + dy * dy);
        /* calculate an offset angle */
        var offsetAngle = GetAngleBetweenPoints();
        offsetAngle += 90;

        // The bulge is a quarter of the chord length: a chord of 8 gives an offset of 2, scaled by
        // 1.1 on one axis and divided by 1.1 on the other.
        var offsetDistance = dist / 4;
        var offsetX = offsetDistance * 1.1 * Math.Sin(offsetAngle * Math.PI / 180);
        var offsetY = offsetDistance / 1.1 * Math.Cos(offsetAngle * Math.PI / 180);

        var midX = (start.X + end.X) / 2;
        var midY = (start.Y + end.Y) / 2;

        if (!reverse)
        {
            offsetX = -offsetX;
            offsetY = -offsetY;
        }

        // When both offsets round to the same nonzero number, X is dropped.
        if (Math.Round(offsetY) != 0 && Math.Round(offsetX) == Math.Round(offsetY)) offsetX = 0;

        // The offsets are applied crosswise (offsetY to X, offsetX to Y), so the sin and cos here
        // act as a perpendicular to the chord. Z is fixed at 0.
        var midPoint = new XYZ(midX + offsetY, midY + offsetX, 0);
        var arc = Arc.Create(start, end, midPoint);
        var detArc = (DetailArc)doc.Create.NewDetailCurve(v, arc);

        /* apply custom line style */
        var de = ElementDaoFactory.Create(detArc);
        if (OptLabelLineStyle != null) detArc.LineStyle = OptLabelLineStyle;

        // Tags the arc with the schema entity so it can be found later as an option label; the
        // text note gets the same schema.
        de.SetEntity(EntityDao.EntityDaoFactory.CreateFromSchema(schem));

        OptionLabelTools.CreateOptionLabelTextNote(doc, midPoint, Rule, OptLabelTextTypeId, HorizontalTextAlignment.Center, TextAlignFlags.TEF_ALIGN_BOTTOM, 0, schem);
        return true;
    }


    public ScopeBoxOptCond(ScopeBoxOpt sbo, string r = "")
    {
        ScopeBoxOpt = sbo;
        Rule = r;
    }
}
