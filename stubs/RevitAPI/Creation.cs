// Stand-in for the Revit API (RevitAPI.dll): Autodesk.Revit.Creation.Document (Document.Create), the
// element factory the add-in (013) uses to make dimensions, groups, detail curves and family
// instances in memory; and the MEP/architecture element classes 013 names.
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace Autodesk.Revit.Creation
{
    public class Document
    {
        private readonly Autodesk.Revit.DB.Document doc;
        internal Document(Autodesk.Revit.DB.Document doc) { this.doc = doc; }

        public Dimension NewDimension(View view, Line line, ReferenceArray references) => NewDimension(view, line, references, null);
        public Dimension NewDimension(View view, Line line, ReferenceArray references, DimensionType dimensionType)
        {
            // Its extent in the view is the dimension line's.
            XYZ a = line.GetEndPoint(0), b = line.GetEndPoint(1);
            // The references are not checked here, so any set gives a dimension; Revit rejects
            // references that cannot be dimensioned.
            var d = new Dimension { OwnerViewId = view.Id, line = line, BoundingBox = new BoundingBoxXYZ { Min = new XYZ(System.Math.Min(a.X, b.X), System.Math.Min(a.Y, b.Y), System.Math.Min(a.Z, b.Z)), Max = new XYZ(System.Math.Max(a.X, b.X), System.Math.Max(a.Y, b.Y), System.Math.Max(a.Z, b.Z)) } };
            foreach (Reference r in references) d.References.Append(r);
            if (dimensionType != null) d.TypeId = dimensionType.Id;
            return doc.AddElement(d, BuiltInCategory.OST_Dimensions);
        }

        /// <summary>Groups the elements: the new group's members carry its id; model or detail group by the members' kind.</summary>
        public Group NewGroup(ICollection<ElementId> elementIds)
        {
            var members = elementIds.Select(doc.GetElement).Where(e => e != null).ToList();
            bool detail = members.Count > 0 && members.All(e => e.OwnerViewId != ElementId.InvalidElementId);
            var category = detail ? BuiltInCategory.OST_IOSDetailGroups : BuiltInCategory.OST_IOSModelGroups;
            var type = doc.AddElement(new GroupType { Name = "Group " + (doc.Elements.OfType<GroupType>().Count() + 1) }, category);
            var g = doc.AddElement(new Group { TypeId = type.Id, Name = type.Name }, category);
            if (detail) g.OwnerViewId = members[0].OwnerViewId;
            foreach (var e in members) e.GroupId = g.Id;
            return g;
        }

        public DetailCurve NewDetailCurve(View view, Curve geometryCurve)
        {
            DetailCurve c = geometryCurve is Arc ? new DetailArc() : geometryCurve is Line ? new DetailLine() : new DetailCurve();
            c.GeometryCurve = geometryCurve;
            c.OwnerViewId = view.Id;
            c.Location = new LocationCurve(geometryCurve);
            return doc.AddElement(c, BuiltInCategory.OST_Lines);
        }

        public FamilyInstance NewFamilyInstance(XYZ origin, FamilySymbol symbol, View specView)
        {
            // Revit throws when the symbol has not been activated; this stub places the instance
            // whatever the symbol's state.
            var fi = new FamilyInstance { TypeId = symbol.Id, OwnerViewId = specView.Id, Location = new LocationPoint(origin), Name = symbol.Name };
            return doc.AddElement(fi, symbol.Category?.BuiltInCategory ?? BuiltInCategory.OST_GenericAnnotation);
        }
    }
}

namespace Autodesk.Revit.DB
{
    public class MEPSystem : Element { }
}

namespace Autodesk.Revit.DB.Mechanical
{
    public class MechanicalSystem : MEPSystem { }
    public class Space : SpatialElement { }
}

namespace Autodesk.Revit.DB.Plumbing
{
    public class PipingSystem : MEPSystem { }
}

namespace Autodesk.Revit.DB.Electrical
{
    public class ElectricalSystem : MEPSystem { }
}

namespace Autodesk.Revit.DB.Architecture
{
    public class Room : SpatialElement { }

    public class RoomTag : IndependentTag
    {
        public Room Room { get; set; }
        public bool AreAnyLinesBrokenForRoomTag() => false;
    }
}
