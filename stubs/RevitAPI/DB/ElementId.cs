// Stand-in for the Revit API (RevitAPI.dll): APIObject, ElementId, WorksetId, ForgeTypeId, AddInId,
// UpdaterId and the other small value types of Autodesk.Revit.DB that the add-in (013) calls.
using System;

namespace Autodesk.Revit.DB
{
    public class APIObject : IDisposable
    {
        public APIObject() { }
        protected APIObject(long handle) { }
        public virtual bool IsReadOnly => false;
        public bool IsValidObject => true;
        public void Dispose() { Dispose(true); }
        protected virtual void Dispose(bool disposing) { }
    }

    /// <summary>An element's id: a 64-bit value; -1 is invalid. Built-in categories and parameters use their enum value.</summary>
    public class ElementId : IComparable<ElementId>, IEquatable<ElementId>
    {
        public ElementId(long id) { Value = id; }
        public ElementId(int id) { Value = id; }
        public ElementId(BuiltInCategory id) { Value = (long)id; }
        public ElementId(BuiltInParameter id) { Value = (long)id; }

        public static ElementId InvalidElementId { get; } = new ElementId(-1L);
        public long Value { get; }
        [Obsolete("Use Value.")]
        public int IntegerValue => (int)Value;
        public BuiltInCategory BuiltInCategory => (BuiltInCategory)Value;
        public BuiltInParameter BuiltInParameter => (BuiltInParameter)Value;

        public int CompareTo(ElementId other) => other is null ? 1 : Value.CompareTo(other.Value);
        public bool Equals(ElementId other) => other is object && other.Value == Value;
        public override bool Equals(object obj) => Equals(obj as ElementId);
        public override int GetHashCode() => Value.GetHashCode();
        public override string ToString() => Value.ToString();
        public static bool operator ==(ElementId a, ElementId b) => a is null ? b is null : a.Equals(b);
        public static bool operator !=(ElementId a, ElementId b) => !(a == b);
        public static bool operator <(ElementId a, ElementId b) => a.CompareTo(b) < 0;
        public static bool operator >(ElementId a, ElementId b) => a.CompareTo(b) > 0;
        public static bool operator <=(ElementId a, ElementId b) => a.CompareTo(b) <= 0;
        public static bool operator >=(ElementId a, ElementId b) => a.CompareTo(b) >= 0;
    }

    public class WorksetId : IEquatable<WorksetId>
    {
        public WorksetId(int id) { IntegerValue = id; }
        public static WorksetId InvalidWorksetId { get; } = new WorksetId(-1);
        public int IntegerValue { get; }
        public bool Equals(WorksetId other) => other is object && other.IntegerValue == IntegerValue;
        public override bool Equals(object obj) => Equals(obj as WorksetId);
        public override int GetHashCode() => IntegerValue;
        public override string ToString() => IntegerValue.ToString();
        public static bool operator ==(WorksetId a, WorksetId b) => a is null ? b is null : a.Equals(b);
        public static bool operator !=(WorksetId a, WorksetId b) => !(a == b);
    }

    /// <summary>A unit, spec or group identifier: a type id string such as "autodesk.unit.unit:millimeters-1.0.1".</summary>
    public class ForgeTypeId : IEquatable<ForgeTypeId>
    {
        public ForgeTypeId() : this("") { }
        public ForgeTypeId(string typeId) { TypeId = typeId ?? ""; }
        public string TypeId { get; }
        public bool Empty() => TypeId.Length == 0;
        public void Clear() { }
        public bool Equals(ForgeTypeId other) => other is object && string.Equals(TypeId, other.TypeId, StringComparison.Ordinal);
        public override bool Equals(object obj) => Equals(obj as ForgeTypeId);
        public override int GetHashCode() => TypeId.GetHashCode();
        public override string ToString() => TypeId;
        public static bool operator ==(ForgeTypeId a, ForgeTypeId b) => a is null ? b is null : a.Equals(b);
        public static bool operator !=(ForgeTypeId a, ForgeTypeId b) => !(a == b);
    }

    public class AddInId
    {
        public AddInId(Guid val) { GUID = val; }
        public Guid GUID { get; }
        public Guid GetGUID() => GUID;
    }

    public class UpdaterId
    {
        public UpdaterId(AddInId addInId, Guid updaterGuid) { AddInId = addInId; Guid = updaterGuid; }
        public AddInId AddInId { get; }
        public Guid Guid { get; }
        public Guid GetGUID() => Guid;
        public override bool Equals(object obj) => obj is UpdaterId u && u.Guid == Guid;
        public override int GetHashCode() => Guid.GetHashCode();
    }

    public class FailureDefinitionId
    {
        public FailureDefinitionId(Guid guid) { Guid = guid; }
        public Guid Guid { get; }
        public override bool Equals(object obj) => obj is FailureDefinitionId f && f.Guid == Guid;
        public override int GetHashCode() => Guid.GetHashCode();
    }

    public class Color : APIObject
    {
        public Color(byte red, byte green, byte blue) { Red = red; Green = green; Blue = blue; }
        public byte Red { get; set; }
        public byte Green { get; set; }
        public byte Blue { get; set; }
        public bool IsValid => true;
        public static Color InvalidColorValue => new Color(0, 0, 0);
    }
}

namespace Autodesk.Revit.DB
{
    /// <summary>Base of the GUID-named identifiers (the UI library's DockablePaneId).</summary>
    public class GuidEnum
    {
        private readonly object proxy;
        private readonly Guid guid;
        protected internal GuidEnum(object proxy) { this.proxy = proxy; }
        public GuidEnum(Guid guid) { this.guid = guid; }
        public Guid Guid => proxy is IGuidEnumProxy p ? p.Guid : guid;
        internal object getProxy() => proxy;
        public override bool Equals(object obj) => obj is GuidEnum g && g.GetType() == GetType() && g.Guid == Guid;
        public override int GetHashCode() => Guid.GetHashCode();
    }

    /// <summary>A host object that names a GUID (implemented by the UI library's proxies).</summary>
    internal interface IGuidEnumProxy
    {
        Guid Guid { get; }
    }
}
