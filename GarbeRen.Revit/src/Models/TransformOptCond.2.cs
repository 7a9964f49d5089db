using GarbeRen.Common.Models;
using GarbeRen.Common;

using Autodesk.Revit.DB;

using GarbeRen.Revit.Models;
using GarbeRen.Revit.ViewModels;

using System.Windows;

namespace GarbeRen.Revit.Models
{
    /// <summary>
    /// One move, rotate or mirror rule of a TransformOpt. The reference planes are plain fields
    /// rather than dependency properties, so bindings are not notified when they change.
    /// </summary>
    public class TransformOptCond : DependencyObject

    {
        #region TransformOpt
        public TransformOpt TransformOpt
        {
            get { return (TransformOpt)GetValue(TransformOptProperty); }
            set { SetValue(TransformOptProperty, value); }
        }
        // Using a DependencyProperty as the backing store for TransformOpt.  This enables animation, styling, binding, etc...
        public static DependencyProperty TransformOptProperty =
            DependencyProperty.Register("TransformOpt", typeof(TransformOpt), typeof(TransformOptCond));
        #endregion

        #region Rule
        public string Rule
        {
            get { return (string)GetValue(RuleProperty); }
            set { SetValue(RuleProperty, value); }
        }

        // Using a DependencyProperty as the backing store for Rule.  This enables animation, styling, binding, etc...
        public static DependencyProperty RuleProperty =
            DependencyProperty.Register("Rule", typeof(string), typeof(TransformOptCond));
        #endregion

        #region Translate
        public bool Translate
        {
            get { return (bool)GetValue(TranslateProperty); }
            set { SetValue(TranslateProperty, value); }
        }

        // Using a DependencyProperty as the backing store for Translate.  This enables animation, styling, binding, etc...
        public static DependencyProperty TranslateProperty =
            DependencyProperty.Register("Translate", typeof(bool), typeof(TransformOptCond));
        #endregion

        #region X

        public UnitViewModel X
        {
            get { return (UnitViewModel)GetValue(XProperty); }
            set { SetValue(XProperty, value); }
        }

        // Using a DependencyProperty as the backing store for X.  This enables animation, styling, binding, etc...
        public static DependencyProperty XProperty =
            DependencyProperty.Register("X", typeof(UnitViewModel), typeof(TransformOptCond));
        #endregion

        #region Y

        public UnitViewModel Y
        {
            get { return (UnitViewModel)GetValue(YProperty); }
            set { SetValue(YProperty, value); }
        }

        // Using a DependencyProperty as the backing store for Y.  This enables animation, styling, binding, etc...
        public static DependencyProperty YProperty =
            DependencyProperty.Register("Y", typeof(UnitViewModel), typeof(TransformOptCond));
        #endregion

        #region Z

        public UnitViewModel Z
        {
            get { return (UnitViewModel)GetValue(ZProperty); }
            set { SetValue(ZProperty, value); }
        }

        // Using a DependencyProperty as the backing store for Z.  This enables animation, styling, binding, etc...
        public static DependencyProperty ZProperty =
            DependencyProperty.Register("Z", typeof(UnitViewModel), typeof(TransformOptCond));
        #endregion

        #region Rotate
        public bool Rotate
        {
            get { return (bool)GetValue(RotateProperty); }
            set { SetValue(RotateProperty, value); }
        }

        // Using a DependencyProperty as the backing store for Rotate.  This enables animation, styling, binding, etc...
        public static DependencyProperty RotateProperty =
            DependencyProperty.Register("Rotate", typeof(bool), typeof(TransformOptCond));
        #endregion

        #region RotateAngle
        public double RotateAngle
        {
            get { return (double)GetValue(RotateAngleProperty); }
            set { SetValue(RotateAngleProperty, value); }
        }

        // Using a DependencyProperty as the backing store for RotateAngle.  This enables animation, styling, binding, etc...
        public static DependencyProperty RotateAngleProperty =
            DependencyProperty.Register("RotateAngle", typeof(double), typeof(TransformOptCond));
        #endregion

        /// <summary>
        /// This is read only when MirrorPlaneSet is true. FindDuplicate dereferences it without a
        /// null check in that case.
        /// </summary>
        public ReferencePlane MirrorPlane;
        #region Mirror
        public bool Mirror
        {
            get { return (bool)GetValue(MirrorProperty); }
            set { SetValue(MirrorProperty, value); }
        }

        // Using a DependencyProperty as the backing store for Mirror.  This enables animation, styling, binding, etc...
        public static DependencyProperty MirrorProperty =
            DependencyProperty.Register("Mirror", typeof(bool), typeof(TransformOptCond));
        #endregion
        #region Copy
        public bool Copy
        {
            get { return (bool)GetValue(CopyProperty); }
            set { SetValue(CopyProperty, value); }
        }

        // Using a DependencyProperty as the backing store for Copy.  This enables animation, styling, binding, etc...
        public static DependencyProperty CopyProperty =
            DependencyProperty.Register("Copy", typeof(bool), typeof(TransformOptCond));
        #endregion

        #region MirrorPlane
        /// <summary>
        /// This flag guards MirrorPlane. Set it only after a plane has been assigned, or duplicate
        /// matching will dereference null.
        /// </summary>
        public bool MirrorPlaneSet
        {
            get { return (bool)GetValue(MirrorPlaneSetProperty); }
            set { SetValue(MirrorPlaneSetProperty, value); }
        }

        // Using a DependencyProperty as the backing store for MirrorPlaneSet.  This enables animation, styling, binding, etc...
        public static DependencyProperty MirrorPlaneSetProperty =
            DependencyProperty.Register("MirrorPlaneSet", typeof(bool), typeof(TransformOptCond));
        #endregion

        /// <summary>
        /// RotatePlane1 and RotatePlane2 are read only when RotatePlanesSet is true, and both must
        /// be non-null at that point.
        /// </summary>
        public ReferencePlane RotatePlane1;
        public ReferencePlane RotatePlane2;
        #region RotatePlanes
        public bool RotatePlanesSet
        {
            get { return (bool)GetValue(RotatePlanesSetProperty); }
            set { SetValue(RotatePlanesSetProperty, value); }
        }

        // Using a DependencyProperty as the backing store for RotatePlanesSet.  This enables animation, styling, binding, etc...
        public static DependencyProperty RotatePlanesSetProperty =
            DependencyProperty.Register("RotatePlanesSet", typeof(bool), typeof(TransformOptCond));
        #endregion

        /// <summary>
        /// Rule is not defaulted to empty, so passing null makes FindDuplicate throw on
        /// Rule.ToLower(). The offsets start with null as their second argument, and all the flags
        /// and RotateAngle keep their defaults of false and 0.
        /// </summary>
        public TransformOptCond(TransformOpt tfo, Document doc, string r="")
        {
            this.TransformOpt = tfo;
            this.Rule = r;
            this.X = new UnitViewModel(doc, null);
            this.Y = new UnitViewModel(doc, null);
            this.Z = new UnitViewModel(doc, null);
        }
    }
}
