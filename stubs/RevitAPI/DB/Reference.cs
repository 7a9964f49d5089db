// Stand-in for the Revit API (RevitAPI.dll): Reference, ReferenceArray and element locations.
// A reference names an element (and optionally a sub-object); its stable representation is
// "uniqueId" or "uniqueId:index".
using System;
using System.Collections;
using System.Collections.Generic;

namespace Autodesk.Revit.DB
{
    /// <summary>
    /// Keeps an element id and a stable string for each reference, and moves element locations by
    /// transforming their point or curve.
    /// </summary>
    public class Reference : APIObject
    {
        private readonly string stable;

        public Reference(Element element) : this(element.Id, element.UniqueId) { }
        internal Reference(ElementId id, string stable) { ElementId = id; this.stable = stable; }

        public ElementId ElementId { get; }
        /// <summary>
        /// Always invalid here, while Revit gives the element inside a linked model for a reference
        /// into a link.
        /// </summary>
        public ElementId LinkedElementId => ElementId.InvalidElementId;
        public XYZ GlobalPoint { get; set; }
        /// <summary>
        /// Always REFERENCE_TYPE_NONE here, whereas Revit reports the kind of geometry the
        /// reference points to, such as a surface or a linear edge.
        /// </summary>
        public ElementReferenceType ElementReferenceType => ElementReferenceType.REFERENCE_TYPE_NONE;

        public string ConvertToStableRepresentation(Document document) => stable;

        public static Reference ParseFromStableRepresentation(Document document, string representation)
        {
            if (string.IsNullOrEmpty(representation)) throw new Autodesk.Revit.Exceptions.ArgumentException("The representation is empty.");
            var uid = representation.Split(':')[0];
            var e = document.GetElement(uid) ?? throw new Autodesk.Revit.Exceptions.ArgumentException("The representation names no element of the document.");
            return new Reference(e.Id, representation);
        }

        public bool EqualTo(Reference other) => other != null && other.stable == stable;
    }

    public enum ElementReferenceType { REFERENCE_TYPE_NONE, REFERENCE_TYPE_LINEAR, REFERENCE_TYPE_SURFACE, REFERENCE_TYPE_FOREIGN, REFERENCE_TYPE_INSTANCE, REFERENCE_TYPE_CUT_EDGE, REFERENCE_TYPE_MESH, REFERENCE_TYPE_SUBELEMENT }

    public class ReferenceArray : APIObject, IEnumerable
    {
        private readonly List<Reference> items = new List<Reference>();
        public ReferenceArray() { }
        public int Size => items.Count;
        public bool IsEmpty => items.Count == 0;
        public void Append(Reference item) => items.Add(item);
        public void Insert(Reference item, int index) => items.Insert(index, item);
        public void Clear() => items.Clear();
        public Reference get_Item(int index) => items[index];
        public void set_Item(int index, Reference value) => items[index] = value;
        [System.Runtime.CompilerServices.IndexerName("Items")]
        public Reference this[int index] { get => items[index]; set => items[index] = value; }
        public IEnumerator GetEnumerator() => items.GetEnumerator();
        public ReferenceArrayIterator ForwardIterator() => new ReferenceArrayIterator(items);
    }

    public class ReferenceArrayIterator : IEnumerator
    {
        private readonly List<Reference> items;
        private int index = -1;
        internal ReferenceArrayIterator(List<Reference> items) { this.items = items; }
        public object Current => items[index];
        public bool MoveNext() => ++index < items.Count;
        public void Reset() { index = -1; }
    }

    public class Location : APIObject
    {
        public virtual bool Move(XYZ translation) => false;
        public virtual bool Rotate(Line axis, double angle) => false;
    }

    public class LocationPoint : Location
    {
        public LocationPoint(XYZ point) { Point = point; }
        public XYZ Point { get; set; }
        public double Rotation { get; set; }
        public override bool Move(XYZ translation) { Point = Point + translation; return true; }
        public override bool Rotate(Line axis, double angle)
        {
            Point = Transform.CreateRotationAtPoint(axis.Direction, angle, axis.Origin).OfPoint(Point);
            Rotation += angle;
            return true;
        }
    }

    public class LocationCurve : Location
    {
        public LocationCurve(Curve curve) { Curve = curve; }
        public Curve Curve { get; set; }
        public override bool Move(XYZ translation) { Curve = Curve.CreateTransformed(Transform.CreateTranslation(translation)); return true; }
        public override bool Rotate(Line axis, double angle)
        {
            Curve = Curve.CreateTransformed(Transform.CreateRotationAtPoint(axis.Direction, angle, axis.Origin));
            return true;
        }
    }
}
