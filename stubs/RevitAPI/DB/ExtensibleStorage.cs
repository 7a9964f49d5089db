// Stand-in for the Revit API (RevitAPI.dll): Autodesk.Revit.DB.ExtensibleStorage. Schemas are
// registered for the session by GUID (SchemaBuilder.Finish); an Entity holds field values for one
// schema (simple values, arrays as IList<T>, maps as IDictionary<K,V>, sub-entities) and elements
// keep copies of the entities set on them. Values with a unit are kept in internal units (feet,
// radians) and converted through the ForgeTypeId overloads.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using RevitArgumentException = Autodesk.Revit.Exceptions.ArgumentException;

namespace Autodesk.Revit.DB.ExtensibleStorage
{
    public enum AccessLevel { Public = 1, Vendor = 2, Application = 3 }
    public enum ContainerType { Simple = 0, Array = 1, Map = 2 }
    public enum FieldType { Simple, Array, Map }

    public class Schema : IDisposable
    {
        /// <summary>
        /// This registry holds only the schemas finished by SchemaBuilder.Finish during this
        /// session. Revit's Lookup also finds schemas that come in with documents that have been
        /// loaded.
        /// </summary>
        private static readonly Dictionary<Guid, Schema> registry = new Dictionary<Guid, Schema>();
        private readonly List<Field> fields = new List<Field>();

        internal Schema(Guid guid, string name, AccessLevel read, AccessLevel write, string vendorId, string documentation, Guid applicationGuid)
        {
            GUID = guid; SchemaName = name; ReadAccessLevel = read; WriteAccessLevel = write;
            VendorId = vendorId; Documentation = documentation; ApplicationGUID = applicationGuid;
        }

        public Guid GUID { get; }
        public string SchemaName { get; }
        public AccessLevel ReadAccessLevel { get; }
        public AccessLevel WriteAccessLevel { get; }
        public string VendorId { get; }
        public string Documentation { get; }
        public Guid ApplicationGUID { get; }
        /// <summary>
        /// IsValidObject is always true here, even after Dispose, and both access checks grant
        /// everything. In Revit, IsValidObject turns false once the object is disposed, and the
        /// access checks compare the calling vendor or add-in against the Vendor and Application
        /// access levels.
        /// </summary>
        public bool IsValidObject => true;
        public bool ReadAccessGranted() => true;
        public bool WriteAccessGranted() => true;

        internal void AddField(Field f) => fields.Add(f);
        public IList<Field> ListFields() => fields.ToList();
        public Field GetField(string fieldName) => fields.FirstOrDefault(f => f.FieldName == fieldName);

        public static Schema Lookup(Guid guid)
        {
            lock (registry) return registry.TryGetValue(guid, out var s) ? s : null;
        }
        internal static void Register(Schema schema)
        {
            lock (registry)
            {
                if (registry.ContainsKey(schema.GUID)) throw new RevitArgumentException("A schema with this GUID already exists.");
                registry[schema.GUID] = schema;
            }
        }
        public void Dispose() { }
    }

    public class SchemaBuilder : IDisposable
    {
        private readonly Guid guid;
        private readonly List<FieldBuilder> fields = new List<FieldBuilder>();
        private string name = "";
        private AccessLevel read = AccessLevel.Public, write = AccessLevel.Public;
        private string vendorId = "", documentation = "";
        private Guid applicationGuid;
        private bool finished;

        public SchemaBuilder(Guid guid) { this.guid = guid; }

        public bool Ready() => name.Length > 0;
        public SchemaBuilder SetSchemaName(string schemaName) { name = schemaName ?? ""; return this; }
        public SchemaBuilder SetReadAccessLevel(AccessLevel level) { read = level; return this; }
        public SchemaBuilder SetWriteAccessLevel(AccessLevel level) { write = level; return this; }
        public SchemaBuilder SetDocumentation(string text) { documentation = text ?? ""; return this; }

        /// <summary>
        /// Any Type is accepted here for values and map keys. Revit throws when the type is not one
        /// of the kinds it supports for fields, such as int, double, string, Guid, ElementId, XYZ,
        /// UV or Entity.
        /// </summary>
        public FieldBuilder AddSimpleField(string fieldName, Type fieldType) => Add(new FieldBuilder(fieldName, ContainerType.Simple, null, fieldType));
        public FieldBuilder AddArrayField(string fieldName, Type fieldType) => Add(new FieldBuilder(fieldName, ContainerType.Array, null, fieldType));
        public FieldBuilder AddMapField(string fieldName, Type keyType, Type valueType) => Add(new FieldBuilder(fieldName, ContainerType.Map, keyType, valueType));

        private FieldBuilder Add(FieldBuilder fb)
        {
            if (finished) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The schema has already been finished.");
            if (fields.Any(f => f.Name == fb.Name)) throw new RevitArgumentException($"A field named '{fb.Name}' already exists.");
            fields.Add(fb);
            return fb;
        }

        /// <summary>Registers the schema for the session; a GUID can be registered once.</summary>
        public Schema Finish()
        {
            if (!Ready()) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The schema has no name.");
            var s = new Schema(guid, name, read, write, vendorId, documentation, applicationGuid);
            foreach (var fb in fields) s.AddField(fb.Build(s));
            Schema.Register(s);
            finished = true;
            return s;
        }
        public void Dispose() { }
    }

    public class FieldBuilder : IDisposable
    {
        internal FieldBuilder(string name, ContainerType container, Type keyType, Type valueType)
        {
            Name = name; Container = container; KeyType = keyType; ValueType = valueType;
        }
        internal string Name { get; }
        internal ContainerType Container { get; }
        internal Type KeyType { get; }
        internal Type ValueType { get; }
        internal ForgeTypeId Spec { get; private set; } = new ForgeTypeId();
        internal Guid SubSchemaGuid { get; private set; }
        internal string Documentation { get; private set; } = "";

        public FieldBuilder SetSpec(ForgeTypeId specTypeId) { Spec = specTypeId ?? new ForgeTypeId(); return this; }
        public FieldBuilder SetSubSchemaGUID(Guid guid) { SubSchemaGuid = guid; return this; }
        public FieldBuilder SetDocumentation(string text) { Documentation = text ?? ""; return this; }
        internal Field Build(Schema s) => new Field(s, Name, Container, KeyType, ValueType, Spec, SubSchemaGuid, Documentation);
        public void Dispose() { }
    }

    public class Field : IDisposable
    {
        private readonly ForgeTypeId spec;

        internal Field(Schema schema, string name, ContainerType container, Type keyType, Type valueType, ForgeTypeId spec, Guid subSchemaGuid, string documentation)
        {
            Schema = schema; FieldName = name; ContainerType = container; KeyType = keyType; ValueType = valueType;
            this.spec = spec; SubSchemaGUID = subSchemaGuid; Documentation = documentation;
        }

        public Schema Schema { get; }
        public Guid SchemaGUID => Schema.GUID;
        public string FieldName { get; }
        public ContainerType ContainerType { get; }
        public Type KeyType { get; }
        public Type ValueType { get; }
        public Guid SubSchemaGUID { get; }
        public string Documentation { get; }
        public bool IsValidObject => true;
        public ForgeTypeId GetSpecTypeId() => spec;

        /// <summary>The .NET type Get/Set take for this field: T, IList&lt;T&gt; or IDictionary&lt;K,T&gt;.</summary>
        internal Type AccessType =>
            ContainerType == ContainerType.Array ? typeof(IList<>).MakeGenericType(ValueType) :
            ContainerType == ContainerType.Map ? typeof(IDictionary<,>).MakeGenericType(KeyType, ValueType) : ValueType;

        internal object DefaultValue()
        {
            if (ContainerType == ContainerType.Array) return Activator.CreateInstance(typeof(List<>).MakeGenericType(ValueType));
            if (ContainerType == ContainerType.Map) return Activator.CreateInstance(typeof(Dictionary<,>).MakeGenericType(KeyType, ValueType));
            if (ValueType == typeof(string)) return "";
            if (ValueType == typeof(ElementId)) return ElementId.InvalidElementId;
            if (ValueType == typeof(XYZ)) return XYZ.Zero;
            if (ValueType == typeof(UV)) return new UV();
            if (ValueType == typeof(Entity)) return new Entity();
            return ValueType.IsValueType ? Activator.CreateInstance(ValueType) : null;
        }
        public void Dispose() { }
    }

    /// <summary>The values of one schema's fields; invalid when made without a schema.</summary>
    public class Entity : IDisposable
    {
        private readonly Dictionary<string, object> values = new Dictionary<string, object>();

        public Entity() { }
        public Entity(Schema schema) { Schema = schema ?? throw new RevitArgumentException("The schema is null."); }
        public Entity(Guid guid) : this(Schema.Lookup(guid)) { }
        public Entity(Entity other) : this(other.Schema) { foreach (var kv in other.values) values[kv.Key] = CopyValue(kv.Value); }

        public Schema Schema { get; }
        public Guid SchemaGUID => Schema?.GUID ?? Guid.Empty;
        public bool IsValidObject => true;
        public bool IsValid() => Schema != null;
        /// <summary>
        /// As with Schema, read and write access is never refused here, whatever the schema's
        /// access levels.
        /// </summary>
        public bool ReadAccessGranted() => true;
        public bool WriteAccessGranted() => true;
        public bool RecognizedField(Field field) => Schema != null && field != null && field.SchemaGUID == Schema.GUID;

        private Field FieldOf(string name)
        {
            if (Schema == null) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The entity is not valid.");
            return Schema.GetField(name) ?? throw new RevitArgumentException($"The schema '{Schema.SchemaName}' has no field named '{name}'.");
        }
        private Field Check(Field field)
        {
            if (!RecognizedField(field)) throw new RevitArgumentException("The field does not belong to this entity's schema.");
            return field;
        }

        public T Get<T>(string fieldName) => Read<T>(FieldOf(fieldName), null);
        public T Get<T>(Field field) => Read<T>(Check(field), null);
        public T Get<T>(string fieldName, ForgeTypeId unitTypeId) => Read<T>(FieldOf(fieldName), unitTypeId);
        public T Get<T>(Field field, ForgeTypeId unitTypeId) => Read<T>(Check(field), unitTypeId);

        public void Set<T>(string fieldName, T value) => Write(FieldOf(fieldName), value, null);
        public void Set<T>(Field field, T value) => Write(Check(field), value, null);
        public void Set<T>(string fieldName, T value, ForgeTypeId unitTypeId) => Write(FieldOf(fieldName), value, unitTypeId);
        public void Set<T>(Field field, T value, ForgeTypeId unitTypeId) => Write(Check(field), value, unitTypeId);

        public void Clear(string fieldName) => values.Remove(FieldOf(fieldName).FieldName);
        public void Clear(Field field) => values.Remove(Check(field).FieldName);

        private T Read<T>(Field field, ForgeTypeId unit)
        {
            if (!typeof(T).IsAssignableFrom(field.AccessType))
                throw new RevitArgumentException($"Field '{field.FieldName}' holds {field.AccessType.Name}, not {typeof(T).Name}.");
            var v = values.TryGetValue(field.FieldName, out var stored) ? CopyValue(stored) : field.DefaultValue();
            return (T)ConvertUnits(v, unit, toInternal: false);
        }

        private void Write<T>(Field field, T value, ForgeTypeId unit)
        {
            if (value == null) throw new RevitArgumentException($"A null value cannot be stored in field '{field.FieldName}'.");
            if (!field.AccessType.IsAssignableFrom(typeof(T)) && !field.AccessType.IsInstanceOfType(value))
                throw new RevitArgumentException($"Field '{field.FieldName}' holds {field.AccessType.Name}, not {typeof(T).Name}.");
            if (field.ValueType == typeof(Entity))
            {
                IEnumerable<Entity> subs = value is Entity one ? new[] { one } : value is IEnumerable<Entity> many ? many : ((IDictionary)value).Values.Cast<Entity>();
                foreach (var sub in subs)
                    if (sub == null || !sub.IsValid() || sub.SchemaGUID != field.SubSchemaGUID)
                        throw new RevitArgumentException($"A sub-entity of field '{field.FieldName}' does not use the field's sub-schema.");
            }
            values[field.FieldName] = ConvertUnits(CopyValue(value), unit, toInternal: true);
        }

        internal Entity Copy() => Schema == null ? new Entity() : new Entity(this);

        private static object CopyValue(object v)
        {
            switch (v)
            {
                case Entity e: return e.Copy();
                case IDictionary d:
                    var dc = (IDictionary)Activator.CreateInstance(typeof(Dictionary<,>).MakeGenericType(d.GetType().GetGenericArguments()));
                    foreach (DictionaryEntry kv in d) dc[kv.Key] = CopyValue(kv.Value);
                    return dc;
                case IList l when l.GetType().IsGenericType || l is Array:
                    var elemType = l.GetType().IsArray ? l.GetType().GetElementType() : l.GetType().GetGenericArguments()[0];
                    var lc = (IList)Activator.CreateInstance(typeof(List<>).MakeGenericType(elemType));
                    foreach (var x in l) lc.Add(CopyValue(x));
                    return lc;
                default: return v;
            }
        }

        private static object ConvertUnits(object v, ForgeTypeId unit, bool toInternal)
        {
            // With no unit, the value passes through unchanged, even when the field has a
            // measurable spec. Revit throws when such a field is read or written without a unit.
            if (unit == null) return v;
            double Conv(double x) => toInternal ? UnitUtils.ConvertToInternalUnits(x, unit) : UnitUtils.ConvertFromInternalUnits(x, unit);
            switch (v)
            {
                case double d: return Conv(d);
                case float f: return (float)Conv(f);
                case XYZ p: return new XYZ(Conv(p.X), Conv(p.Y), Conv(p.Z));
                case UV uv: return new UV(Conv(uv.U), Conv(uv.V));
                case IList<double> l: return l.Select(Conv).ToList();
                case IList<XYZ> l: return l.Select(p => new XYZ(Conv(p.X), Conv(p.Y), Conv(p.Z))).ToList();
                default: return v;
            }
        }
        public void Dispose() { }
    }

    /// <summary>Passes elements that carry an entity of the schema.</summary>
    public class ExtensibleStorageFilter : ElementQuickFilter
    {
        private readonly Guid schemaGuid;
        public ExtensibleStorageFilter(Guid schemaGuid) : this(schemaGuid, false) { }
        public ExtensibleStorageFilter(Guid schemaGuid, bool inverted) : base(inverted) { this.schemaGuid = schemaGuid; }
        internal override bool Passes(Element e) => e.HasEntity(schemaGuid);
    }
}
