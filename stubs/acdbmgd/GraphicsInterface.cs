// Stand-in for acdbmgd.dll, namespace Autodesk.AutoCAD.GraphicsInterface (AutoCAD managed API):
// drawables and the world-draw callbacks a jig overrides; nothing is drawn.
using System;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.GraphicsInterface
{
    [Serializable]
    public abstract class Drawable : RXObject
    {
        public virtual bool IsPersistent => false;
        public virtual ObjectId Id => ObjectId.Null;
        public virtual bool WorldDraw(WorldDraw wd) => true;
        public virtual void ViewportDraw(ViewportDraw vd) { }
    }

    public class Geometry
    {
        public int DrawCount { get; private set; }
        /// <summary>
        /// Each call only increments DrawCount and returns true, so nothing is rendered here;
        /// AutoCAD's geometry draws the primitive on screen.
        /// </summary>
        public bool Draw(Drawable value) { DrawCount++; return true; }
        public bool WorldLine(Point3d startPoint, Point3d endPoint) { DrawCount++; return true; }
        public bool Polyline(Point3dCollection points, Vector3d normal, IntPtr subEntityMarker) { DrawCount++; return true; }
        public bool Circle(Point3d center, double radius, Vector3d normal) { DrawCount++; return true; }
        public bool Text(Point3d position, Vector3d normal, Vector3d direction, double height, double width, double oblique, string message) { DrawCount++; return true; }
        public void PushModelTransform(Matrix3d matrix) { }
        public void PopModelTransform() { }
    }

    public class SubEntityTraits
    {
        public short Color { get; set; }
        public ObjectId LayerId { get; set; }
        public ObjectId LineTypeId { get; set; }
        public LineWeight LineWeight { get; set; }
    }

    public class WorldDraw : RXObject
    {
        public Geometry Geometry { get; } = new Geometry();
        public SubEntityTraits SubEntityTraits { get; } = new SubEntityTraits();
        public bool RegenAbort => false;
        /// <summary>
        /// IsDragging is fixed at true here, while AutoCAD reports true only while the graphics are
        /// being dragged.
        /// </summary>
        public bool IsDragging => true;
    }

    public class ViewportDraw : WorldDraw
    {
    }

    public enum TransientDrawingMode { DirectShortTerm = 0, Highlight = 1, DirectTopmost = 2, Main = 3, Contrast = 4 }

    /// <summary>Transient graphics; keeps the drawables it is given.</summary>
    public class TransientManager
    {
        public static TransientManager CurrentTransientManager { get; } = new TransientManager();
        public System.Collections.Generic.List<Drawable> Transients { get; } = new System.Collections.Generic.List<Drawable>();
        public bool AddTransient(Drawable d, TransientDrawingMode mode, int subDrawingMode, IntegerCollection viewportNumbers) { Transients.Add(d); return true; }
        public bool EraseTransient(Drawable d, IntegerCollection viewportNumbers) => Transients.Remove(d);
        public void EraseTransients(TransientDrawingMode mode, int subDrawingMode, IntegerCollection viewportNumbers) { Transients.Clear(); }
        public void UpdateTransient(Drawable d, IntegerCollection viewportNumbers) { }
    }
}

namespace Autodesk.AutoCAD.Geometry
{
    public class IntegerCollection : System.Collections.ObjectModel.Collection<int>
    {
        public IntegerCollection() { }
        public IntegerCollection(int[] values) { foreach (var v in values) Add(v); }
    }
}
