// Part of the stand-in for the Revit API (Revit is a CAD host that no package registry serves):
// extensible storage. Schemas are kept in memory by GUID (Finish gives back an earlier schema of the
// same GUID and definition, and refuses a different one); an entity holds string fields, string maps
// and string lists by field name, read and written as string, IDictionary<string, string> and
// IList<string>, as Revit requires.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB.ExtensibleStorage
{
    public partial class Field
    {
        internal Field(Schema schema, FieldBuilder b) { Schema = schema; FieldName = b.name; ContainerType = b.container; }
        public Schema Schema { get; }
        public string FieldName { get; }
        public ContainerType ContainerType { get; }
    }

    public partial class FieldBuilder
    {
        internal string name;
        internal ContainerType container;
        /// <summary>
        /// The documentation text is ignored in this stub, unlike Revit, which records it on the
        /// field.
        /// </summary>
        public FieldBuilder SetDocumentation(string documentation) => this;
    }

    public partial class SchemaBuilder
    {
        readonly Guid guid;
        readonly List<FieldBuilder> fields = new List<FieldBuilder>();
        string name = "";
        public SchemaBuilder(Guid guid) { this.guid = guid; }
        /// <summary>
        /// Both access levels are ignored in this stub, unlike Revit, which records them on the
        /// schema and enforces them when entities are read or written.
        /// </summary>
        public SchemaBuilder SetReadAccessLevel(AccessLevel level) => this;
        public SchemaBuilder SetWriteAccessLevel(AccessLevel level) => this;
        public SchemaBuilder SetSchemaName(string schemaName) { name = schemaName; return this; }
        public FieldBuilder AddSimpleField(string fieldName, Type fieldType) => AddField(fieldName, ContainerType.Simple, fieldType, null);
        public FieldBuilder AddArrayField(string fieldName, Type fieldType) => AddField(fieldName, ContainerType.Array, fieldType, null);
        public FieldBuilder AddMapField(string fieldName, Type keyType, Type valueType) => AddField(fieldName, ContainerType.Map, valueType, keyType);
        FieldBuilder AddField(string fieldName, ContainerType container, Type valueType, Type keyType)
        {
            if (string.IsNullOrEmpty(fieldName) || fields.Any(f => f.name == fieldName)) throw new ArgumentException("Invalid or repeated field name: " + fieldName);
            // Only string values, and string keys for maps, are accepted in this stub, unlike
            // Revit, which also stores numbers, booleans, element ids, points, GUIDs and
            // sub-entities.
            if (valueType != typeof(string) || keyType != null && keyType != typeof(string)) throw new ArgumentException("The stand-in stores string fields only.");
            var fb = new FieldBuilder { name = fieldName, container = container };
            fields.Add(fb);
            return fb;
        }
        public Schema Finish()
        {
            if (string.IsNullOrEmpty(name)) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The schema has no name.");
            var schema = new Schema(guid, name);
            schema.fields.AddRange(fields.Select(f => new Field(schema, f)));
            lock (Schema.registry)
            {
                if (Schema.registry.TryGetValue(guid, out var old))
                    return old.SchemaName == name && old.fields.Count == schema.fields.Count && schema.fields.All(f => old.GetField(f.FieldName)?.ContainerType == f.ContainerType)
                        ? old : throw new Autodesk.Revit.Exceptions.InvalidOperationException("The GUID is already taken by a schema of another name or other fields.");
                Schema.registry[guid] = schema;
            }
            return schema;
        }
    }

    public partial class Schema
    {
        internal static readonly Dictionary<Guid, Schema> registry = new Dictionary<Guid, Schema>();
        internal readonly List<Field> fields = new List<Field>();
        internal Schema(Guid guid, string name) { GUID = guid; SchemaName = name; }
        public Guid GUID { get; }
        public string SchemaName { get; }
        public IList<Field> ListFields() => fields.ToList();
        public Field GetField(string fieldName) => fields.FirstOrDefault(f => f.FieldName == fieldName);
        public static Schema Lookup(Guid guid) { lock (registry) return registry.TryGetValue(guid, out var s) ? s : null; }
        public static IList<Schema> ListSchemas() { lock (registry) return registry.Values.ToList(); }
    }

    public partial class Entity
    {
        internal Dictionary<string, object> values = new Dictionary<string, object>();
        public Entity() { }
        public Entity(Schema schema) { Schema = schema; }
        public Schema Schema { get; private set; }
        public Guid SchemaGUID => Schema?.GUID ?? Guid.Empty;

        public T Get<T>(string fieldName) => Get<T>(FieldOf(fieldName));
        public T Get<T>(Field field)
        {
            Check(field, typeof(T));
            values.TryGetValue(field.FieldName, out var v);
            switch (field.ContainerType)
            {
                case ContainerType.Map: return (T)(object)(v is Dictionary<string, string> m ? new Dictionary<string, string>(m) : new Dictionary<string, string>());
                case ContainerType.Array: return (T)(object)(v is List<string> l ? new List<string>(l) : new List<string>());
                default: return (T)(object)(v as string ?? "");
            }
        }
        public void Set<T>(string fieldName, T value) => Set(FieldOf(fieldName), value);
        public void Set<T>(Field field, T value)
        {
            Check(field, typeof(T));
            object v = value;
            if (field.ContainerType == ContainerType.Map) v = new Dictionary<string, string>((IDictionary<string, string>)v);
            else if (field.ContainerType == ContainerType.Array) v = new List<string>((IEnumerable<string>)v);
            else if (!(v is string)) throw new ArgumentException("The field " + field.FieldName + " holds a string.");
            values[field.FieldName] = v;
        }

        Field FieldOf(string fieldName) => Schema?.GetField(fieldName) ?? throw new ArgumentException("No field " + fieldName + " in the entity's schema.");
        void Check(Field field, Type type)
        {
            if (Schema == null) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The entity is not valid.");
            if (field == null || field.Schema.GUID != Schema.GUID || Schema.GetField(field.FieldName) == null)
                throw new ArgumentException("The field does not belong to the entity's schema.");
            var want = field.ContainerType == ContainerType.Map ? typeof(IDictionary<string, string>) : field.ContainerType == ContainerType.Array ? typeof(IList<string>) : typeof(string);
            if (type != want) throw new ArgumentException("The field " + field.FieldName + " is read and written as " + want.Name + ".");
        }

        internal Entity Copy(Schema schema = null)
        {
            var copy = new Entity(schema ?? Schema);
            foreach (var kv in values)
                copy.values[kv.Key] = kv.Value is Dictionary<string, string> m ? new Dictionary<string, string>(m)
                    : kv.Value is List<string> l ? new List<string>(l) : kv.Value;
            return copy;
        }
    }
}
