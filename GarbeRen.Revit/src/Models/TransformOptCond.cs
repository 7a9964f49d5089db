/*
 * Holds one condition of a TransformOpt for WPF binding: a rule, a translate flag with X, Y and Z
 * amounts, a rotate flag and angle, and mirror and copy flags. The reference planes for rotation
 * and mirroring are plain fields, not dependency properties, so assigning them raises no change
 * notification. The two Set flags record whether planes were chosen. TransformOpt.FindDuplicate
 * reads the planes' ids only when those flags are true.
 */
using System.Windows;
using Autodesk.Revit.DB;
using GarbeRen.Revit.ViewModels;

namespace GarbeRen.Revit.Models
{
    public class TransformOptCond : DependencyObject
    {
        /// <summary>
        /// FindDuplicate reads MirrorPlane.Id whenever MirrorPlaneSet is true, so the flag should
        /// only be set once this field holds a plane.
        /// </summary>
        public ReferencePlane MirrorPlane;
        /// <summary>
        /// Paired with RotatePlane2 under RotatePlanesSet; FindDuplicate treats the two as an
        /// unordered pair.
        /// </summary>
        public ReferencePlane RotatePlane1;
        public ReferencePlane RotatePlane2;

        #region Properties
        /// <summary>
        /// Back reference to the owning option, set by the constructor.
        /// </summary>
        public TransformOpt TransformOpt
        {
            get { return (TransformOpt)GetValue(TransformOptProperty); }
            set { SetValue(TransformOptProperty, value); }
        }
        public static DependencyProperty TransformOptProperty =
            DependencyProperty.Register(nameof(TransformOpt), typeof(TransformOpt), typeof(TransformOptCond));

        public string Rule
        {
            get { return (string)GetValue(RuleProperty); }
            set { SetValue(RuleProperty, value); }
        }
        public static DependencyProperty RuleProperty =
            DependencyProperty.Register(nameof(Rule), typeof(string), typeof(TransformOptCond));

        public bool Translate
        {
            get { return (bool)GetValue(TranslateProperty); }
            set { SetValue(TranslateProperty, value); }
        }
        public static DependencyProperty TranslateProperty =
            DependencyProperty.Register(nameof(Translate), typeof(bool), typeof(TransformOptCond));

        /// <summary>
        /// Each axis is a UnitViewModel created on the document. Duplicate checks compare only its
        /// UserInputTypeDouble.
        /// </summary>
        public UnitViewModel X
        {
            get { return (UnitViewModel)GetValue(XProperty); }
            set { SetValue(XProperty, value); }
        }
        public static DependencyProperty XProperty =
            DependencyProperty.Register(nameof(X), typeof(UnitViewModel), typeof(TransformOptCond));

        public UnitViewModel Y
        {
            get { return (UnitViewModel)GetValue(YProperty); }
            set { SetValue(YProperty, value); }
        }
        public static DependencyProperty YProperty =
            DependencyProperty.Register(nameof(Y), typeof(UnitViewModel), typeof(TransformOptCond));

        public UnitViewModel Z
        {
            get { return (UnitViewModel)GetValue(ZProperty); }
            set { SetValue(ZProperty, value); }
        }
        public static DependencyProperty ZProperty =
            DependencyProperty.Register(nameof(Z), typeof(UnitViewModel), typeof(TransformOptCond));

        public bool Rotate
        {
            get { return (bool)GetValue(RotateProperty); }
            set { SetValue(RotateProperty, value); }
        }
        public static DependencyProperty RotateProperty =
            DependencyProperty.Register(nameof(Rotate), typeof(bool), typeof(TransformOptCond));

        /// <summary>
        /// Defaults to 0 and is compared by exact equality in FindDuplicate.
        /// </summary>
        public double RotateAngle
        {
            get { return (double)GetValue(RotateAngleProperty); }
            set { SetValue(RotateAngleProperty, value); }
        }
        public static DependencyProperty RotateAngleProperty =
            DependencyProperty.Register(nameof(RotateAngle), typeof(double), typeof(TransformOptCond));

        public bool Mirror
        {
            get { return (bool)GetValue(MirrorProperty); }
            set { SetValue(MirrorProperty, value); }
        }
        public static DependencyProperty MirrorProperty =
            DependencyProperty.Register(nameof(Mirror), typeof(bool), typeof(TransformOptCond));

        public bool Copy
        {
            get { return (bool)GetValue(CopyProperty); }
            set { SetValue(CopyProperty, value); }
        }
        public static DependencyProperty CopyProperty =
            DependencyProperty.Register(nameof(Copy), typeof(bool), typeof(TransformOptCond));

        /// <summary>
        /// Defaults to false, so a fresh condition skips the mirror plane comparison.
        /// </summary>
        public bool MirrorPlaneSet
        {
            get { return (bool)GetValue(MirrorPlaneSetProperty); }
            set { SetValue(MirrorPlaneSetProperty, value); }
        }

        public static DependencyProperty MirrorPlaneSetProperty =
    DependencyProperty.Register( nameof( MirrorPlaneSet ), typeof( bool ), typeof( TransformOptCond ) );

        /// <summary>
        /// Defaults to false, so a fresh condition skips the rotate plane comparison.
        /// </summary>
        public bool RotatePlanesSet
        {
            get { return (bool)GetValue( RotatePlanesSetProperty ); }
            set { SetValue( RotatePlanesSetProperty, value ); }
        }
        public static DependencyProperty RotatePlanesSetProperty =
        DependencyProperty.Register( nameof( RotatePlanesSet ), typeof( bool ), typeof( TransformOptCond ) );

        #endregion

        /// <summary>
        /// Only the owner, rule and the three axis models are set. The flags start false,
        /// RotateAngle starts at 0 and the plane fields start null.
        /// </summary>
        public TransformOptCond(TransformOpt tfo, Document doc, string r = "")
        {
            TransformOpt = tfo;
            Rule = r;
            X = new UnitViewModel(doc);
            Y = new UnitViewModel(doc);
            Z = new UnitViewModel(doc);
        }
    }
}
