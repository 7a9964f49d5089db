// Stand-in for the Revit API (RevitAPI.dll): Element, Parameter, Definition and ParameterSet.
// An element lives in one Document under its ElementId; it carries a category, named and built-in
// parameters, a bounding box, extensible-storage entities and the plain properties 013 reads.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB.ExtensibleStorage;

namespace Autodesk.Revit.DB
{
    public class Element : IDisposable
    {
        private List<Parameter> parameters = new List<Parameter>();
        private Dictionary<Guid, Entity> entities = new Dictionary<Guid, Entity>();
        private string name = "";
        internal bool deleted;

        public Document Document { get; internal set; }
        public ElementId Id { get; internal set; } = ElementId.InvalidElementId;
        public string UniqueId { get; internal set; } = "";
        public virtual string Name { get => name; set => name = value ?? ""; }
        /// <summary>Set by the host (or the creating call); null for elements without a category.</summary>
        public Category Category { get; set; }
        public bool IsValidObject => !deleted && Document != null;
        public bool Pinned { get; set; }
        public ElementId OwnerViewId { get; set; } = ElementId.InvalidElementId;
        public ElementId GroupId { get; set; } = ElementId.InvalidElementId;
        public ElementId LevelId { get; set; } = ElementId.InvalidElementId;
        public WorksetId WorksetId { get; set; } = WorksetId.InvalidWorksetId;
        public DesignOption DesignOption { get; set; }
        public Location Location { get; set; }
        /// <summary>The element's box in model space; null when it has none.</summary>
        public BoundingBoxXYZ BoundingBox { get; set; }
        public ParameterSet Parameters => new ParameterSet(parameters);
        public ElementId TypeId { get; set; } = ElementId.InvalidElementId;

        public virtual BoundingBoxXYZ get_BoundingBox(View view) => BoundingBox?.Copy();
        public GeometryElement get_Geometry(Options options) => Geometry;
        public GeometryElement Geometry { get; set; }

        public Parameter get_Parameter(BuiltInParameter parameterId) => parameters.FirstOrDefault(p => p.Id.Value == (long)parameterId);
        public Parameter get_Parameter(Guid guid) => parameters.FirstOrDefault(p => p.GUID == guid);
        public Parameter get_Parameter(Definition definition) => parameters.FirstOrDefault(p => ReferenceEquals(p.Definition, definition) || p.Definition.Name == definition?.Name);
        public Parameter LookupParameter(string name) => parameters.FirstOrDefault(p => p.Definition.Name == name);
        public IList<Parameter> GetParameters(string name) => parameters.Where(p => p.Definition.Name == name).ToList();
        public IList<Parameter> GetOrderedParameters() => parameters.ToList();
        public Parameter GetParameterFromId(ElementId id) => parameters.FirstOrDefault(p => p.Id == id);

        /// <summary>Adds a parameter to this element (used by the host and by creating calls).</summary>
        public Parameter AddParameter(string name, StorageType storageType, object value = null, BuiltInParameter builtIn = BuiltInParameter.INVALID_VALUE_BUILTINPARAMETER, bool isReadOnly = false)
        {
            var id = builtIn != BuiltInParameter.INVALID_VALUE_BUILTINPARAMETER ? new ElementId(builtIn) : new ElementId(-(10000L + parameters.Count));
            var p = new Parameter(this, new InternalDefinition(name, builtIn), storageType, id) { IsReadOnly = isReadOnly };
            p.SetRaw(value);
            parameters.Add(p);
            return p;
        }

        public ElementId GetTypeId() => TypeId;
        /// <summary>Gives the element another type; returns the element's id.</summary>
        public ElementId ChangeTypeId(ElementId typeId) { TypeId = typeId; return Id; }
        public static ICollection<ElementId> ChangeTypeId(Document document, ICollection<ElementId> elementIds, ElementId typeId)
        {
            foreach (var id in elementIds) document.GetElement(id)?.ChangeTypeId(typeId);
            return elementIds;
        }
        public ICollection<ElementId> GetValidTypes() => new List<ElementId>();
        public IList<ElementId> GetDependentElements(ElementFilter filter) =>
            Document.Elements.Where(e => e != this && (e.OwnerViewId == Id || e.GroupId == Id || e.HostInternal == this) && (filter == null || filter.PassesElement(e))).Select(e => e.Id).ToList();
        internal virtual Element HostInternal => null;
        public GeometryObject GetGeometryObjectFromReference(Reference reference) => reference == null ? null : GeometryOf(reference.ConvertToStableRepresentation(Document));
        /// <summary>The geometry a reference's stable representation names (a wall's faces); none for other elements.</summary>
        internal virtual GeometryObject GeometryOf(string stable) => null;
        public static ChangeType GetChangeTypeElementAddition() => ChangeType.Addition;
        public bool IsExternalFileReference() => ExternalFileReference != null;
        public ExternalFileReference GetExternalFileReference() => ExternalFileReference;
        internal ExternalFileReference ExternalFileReference { get; set; }

        // Extensible storage: the element keeps a copy of one entity per schema.
        public Entity GetEntity(Schema schema)
        {
            if (schema != null && entities.TryGetValue(schema.GUID, out var e)) return e.Copy();
            return new Entity();
        }
        public void SetEntity(Entity entity)
        {
            if (entity == null || !entity.IsValid()) throw new Autodesk.Revit.Exceptions.ArgumentException("The entity is not valid.");
            entities[entity.SchemaGUID] = entity.Copy();
        }
        public bool DeleteEntity(Schema schema) => schema != null && entities.Remove(schema.GUID);
        internal bool HasEntity(Guid schemaGuid) => entities.ContainsKey(schemaGuid);

        /// <summary>A copy of this element (parameters and entities included) that belongs to no document yet.</summary>
        internal Element CloneElement()
        {
            var c = (Element)MemberwiseClone();
            c.parameters = parameters.Select(p => p.CopyFor(c)).ToList();
            c.entities = entities.ToDictionary(kv => kv.Key, kv => kv.Value.Copy());
            // The copy has a location of its own: moving it leaves the original where it is.
            if (Location is LocationPoint lp) c.Location = new LocationPoint(lp.Point) { Rotation = lp.Rotation };
            else if (Location is LocationCurve lc) c.Location = new LocationCurve(lc.Curve);
            c.Document = null; c.Id = ElementId.InvalidElementId; c.UniqueId = "";
            return c;
        }

        public void Dispose() { }
        public override string ToString() => $"{GetType().Name} {Id}";
    }

    public class ElementType : Element
    {
        public virtual string FamilyName { get; set; } = "";
        public ICollection<ElementId> GetSimilarTypes() =>
            Document.Elements.Where(e => e != this && e.GetType() == GetType()).Select(e => e.Id).ToList();
        public virtual ElementType Duplicate(string name)
        {
            var copy = (ElementType)CloneElement();
            copy.Name = name;
            return Document.AddElement(copy);
        }
    }

    /// <summary>One value of an element: its definition, storage type and value.</summary>
    public class Parameter : APIObject
    {
        private object value;
        private bool hasValue;

        internal Parameter(Element element, Definition definition, StorageType storageType, ElementId id)
        {
            Element = element; Definition = definition; StorageType = storageType; Id = id;
        }

        public Element Element { get; }
        public Definition Definition { get; }
        public StorageType StorageType { get; }
        public ElementId Id { get; }
        public new bool IsReadOnly { get; set; }
        public bool IsShared => GUID != Guid.Empty;
        public Guid GUID { get; set; }
        public bool HasValue => hasValue;
        public ForgeTypeId GetUnitTypeId() => UnitTypeId.Feet;

        internal Parameter CopyFor(Element owner)
        {
            var p = new Parameter(owner, Definition, StorageType, Id) { IsReadOnly = IsReadOnly, GUID = GUID };
            p.value = value; p.hasValue = hasValue;
            return p;
        }

        internal void SetRaw(object v)
        {
            if (v == null) { hasValue = false; value = null; return; }
            switch (StorageType)
            {
                case StorageType.Integer: value = Convert.ToInt32(v); break;
                case StorageType.Double: value = Convert.ToDouble(v); break;
                case StorageType.String: value = Convert.ToString(v); break;
                case StorageType.ElementId: value = v as ElementId ?? new ElementId(Convert.ToInt64(v)); break;
                default: value = v; break;
            }
            hasValue = true;
        }

        private bool Put(StorageType type, object v)
        {
            if (IsReadOnly) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The parameter is read-only.");
            if (StorageType != type) return false;
            SetRaw(v);
            return true;
        }

        public bool Set(string v)
        {
            if (!Put(StorageType.String, v ?? "")) return false;
            // A name parameter renames its element (a scope box, a view, a level).
            if (Definition is InternalDefinition d && (d.BuiltInParameter == BuiltInParameter.VOLUME_OF_INTEREST_NAME
                || d.BuiltInParameter == BuiltInParameter.VIEW_NAME || d.BuiltInParameter == BuiltInParameter.DATUM_TEXT))
                Element.Name = v ?? "";
            return true;
        }
        public bool Set(int v) => Put(StorageType.Integer, v);
        public bool Set(double v) => Put(StorageType.Double, v);
        public bool Set(ElementId v) => Put(StorageType.ElementId, v);
        public bool ClearValue() { hasValue = false; value = null; return true; }

        public string AsString() => StorageType == StorageType.String ? (string)value : null;
        public int AsInteger() => StorageType == StorageType.Integer && hasValue ? (int)value : 0;
        public double AsDouble() => StorageType == StorageType.Double && hasValue ? (double)value : 0.0;
        public ElementId AsElementId() => StorageType == StorageType.ElementId && hasValue ? (ElementId)value : ElementId.InvalidElementId;

        /// <summary>The value as shown to the user; numbers use the invariant culture.</summary>
        public string AsValueString()
        {
            if (!hasValue) return StorageType == StorageType.String ? "" : null;
            switch (StorageType)
            {
                case StorageType.Double: return ((double)value).ToString(System.Globalization.CultureInfo.InvariantCulture);
                case StorageType.ElementId:
                    var e = Element?.Document?.GetElement((ElementId)value);
                    return e != null ? e.Name : value.ToString();
                default: return Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture);
            }
        }
        public string AsValueString(FormatOptions formatOptions) => AsValueString();

        public bool SetValueString(string valueString)
        {
            switch (StorageType)
            {
                case StorageType.Double:
                    return double.TryParse(valueString, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out var d) && Set(d);
                case StorageType.Integer:
                    return int.TryParse(valueString, out var i) && Set(i);
                case StorageType.String:
                    return Set(valueString);
                default:
                    return false;
            }
        }
    }

    public abstract class Definition : APIObject
    {
        protected Definition(string name) { Name = name ?? ""; }
        public string Name { get; }
        public ForgeTypeId GetDataType() => DataType;
        public ForgeTypeId DataType { get; set; } = new ForgeTypeId();
        public ForgeTypeId GetGroupTypeId() => new ForgeTypeId();
        [Obsolete]
        public BuiltInParameterGroup ParameterGroup => BuiltInParameterGroup.INVALID;
    }

    public class InternalDefinition : Definition
    {
        internal InternalDefinition(string name, BuiltInParameter builtIn) : base(name) { BuiltInParameter = builtIn; }
        public BuiltInParameter BuiltInParameter { get; }
        public bool Visible => true;
        public ElementId Id => new ElementId(BuiltInParameter);
    }

    public class ParameterSet : IEnumerable<Parameter>
    {
        private readonly List<Parameter> items;
        internal ParameterSet(IEnumerable<Parameter> parameters) { items = parameters.ToList(); }
        public int Size => items.Count;
        public bool IsEmpty => items.Count == 0;
        public bool Contains(Parameter item) => items.Contains(item);
        public IEnumerator<Parameter> GetEnumerator() => items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => items.GetEnumerator();
        public ParameterSetIterator ForwardIterator() => new ParameterSetIterator(items);
    }

    public class ParameterSetIterator : IEnumerator
    {
        private readonly List<Parameter> items;
        private int index = -1;
        internal ParameterSetIterator(List<Parameter> items) { this.items = items; }
        public object Current => items[index];
        public bool MoveNext() => ++index < items.Count;
        public void Reset() { index = -1; }
    }
}
