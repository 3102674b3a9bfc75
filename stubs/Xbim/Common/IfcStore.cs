// Stands in for the Xbim toolkit's model store (Xbim.Ifc.IfcStore, Xbim.IO, Xbim.Common.Step21; the package is not
// served here): an in-memory IFC model of one schema with its instances, editor credentials and transactions,
// saved as and opened from an IFC STEP physical file (ISO 10303-21). Written from CyneVia.Ifc's calls.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using Xbim.Common;
using Xbim.Common.Step21;
using Xbim.Ifc;

namespace Xbim.Common.Step21
{
    /// <summary>The IFC schema of a model.</summary>
    public enum XbimSchemaVersion
    {
        Ifc4,
        Ifc2X3,
    }
}

namespace Xbim.IO
{
    /// <summary>Where a store keeps its instances; this stand-in keeps them in memory.</summary>
    public enum XbimStoreType
    {
        InMemoryModel,
    }
}

namespace Xbim.Common.Enumerations
{
    /// <summary>The unit set that IfcProject.Initialize assigns: SI units, lengths in millimetres.</summary>
    public enum ProjectUnits
    {
        SIUnitsUK,
    }
}

namespace Xbim.Common
{
    /// <summary>The instances of a store, in the order of their instance numbers.</summary>
    public sealed class EntityCollection : IEnumerable<IPersistEntity>
    {
        private readonly IfcStore model;
        private readonly List<PersistEntity> items = new();
        internal EntityCollection(IfcStore model) { this.model = model; }

        public int Count => items.Count;

        /// <summary>A new instance of the entity class <paramref name="type"/>, numbered after the last one.</summary>
        public IPersistEntity New(Type type)
        {
            model.CheckTransaction();
            if (!typeof(PersistEntity).IsAssignableFrom(type) || type.IsAbstract) throw new ArgumentException("Not an entity class: " + type.FullName, nameof(type));
            var entity = (PersistEntity)Activator.CreateInstance(type);
            Add(entity, items.Count == 0 ? 1 : items[items.Count - 1].EntityLabel + 1);
            model.Transaction?.Created.Add(entity);
            entity.OnNew();
            return entity;
        }

        public T New<T>() where T : IPersistEntity => (T)New(typeof(T));

        public IEnumerable<T> OfType<T>() => items.OfType<T>();

        internal void Add(PersistEntity entity, int label)
        {
            entity.EntityLabel = label;
            entity.Model = model;
            items.Add(entity);
        }

        internal bool Remove(PersistEntity entity) => items.Remove(entity);

        public IEnumerator<IPersistEntity> GetEnumerator() => items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>A unit of change on a store; changes not committed are rolled back on Dispose.</summary>
    public interface ITransaction : IDisposable
    {
        void Commit();
    }
}

namespace Xbim.Ifc
{
    /// <summary>Who writes the model: goes into the owner history of new rooted entities and the file header.</summary>
    public sealed class XbimEditorCredentials
    {
        public string ApplicationDevelopersName { get; set; }
        public string ApplicationFullName { get; set; }
        public string ApplicationIdentifier { get; set; }
        public string ApplicationVersion { get; set; }
        public string EditorsFamilyName { get; set; }
        public string EditorsOrganisationName { get; set; }
    }

    /// <summary>An IFC model of one schema, kept in memory, saved as and opened from an IFC STEP file.</summary>
    public sealed class IfcStore : IDisposable
    {
        private IfcStore(XbimEditorCredentials credentials, XbimSchemaVersion schema)
        {
            Credentials = credentials;
            SchemaVersion = schema;
            Instances = new EntityCollection(this);
        }

        public EntityCollection Instances { get; }
        public XbimSchemaVersion SchemaVersion { get; }
        /// <summary>The editor credentials the store was created with (none for an opened file).</summary>
        public XbimEditorCredentials Credentials { get; }
        internal Transaction Transaction { get; private set; }

        public static IfcStore Create(XbimEditorCredentials credentials, XbimSchemaVersion schema, Xbim.IO.XbimStoreType storeType) =>
            new IfcStore(credentials, schema);

        /// <summary>Reads an IFC STEP file; the schema comes from its FILE_SCHEMA header.</summary>
        public static IfcStore Open(string path)
        {
            string text = File.ReadAllText(path, System.Text.Encoding.UTF8);
            XbimSchemaVersion schema = StepReader.Schema(text);
            var store = new IfcStore(null, schema);
            StepReader.Read(store, text);
            return store;
        }

        /// <summary>The assembly of the entity classes of a schema (they stand beside this one).</summary>
        internal static Assembly SchemaAssembly(XbimSchemaVersion schema) =>
            Assembly.Load(schema == XbimSchemaVersion.Ifc4 ? "Xbim.Ifc4" : "Xbim.Ifc2x3");

        public ITransaction BeginTransaction(string name)
        {
            if (Transaction != null) throw new InvalidOperationException("A transaction is already running: " + Transaction.Name);
            return Transaction = new Transaction(this, name);
        }

        internal void CheckTransaction()
        {
            if (Transaction == null) throw new InvalidOperationException("The model can be changed only inside a transaction.");
        }

        internal void EndTransaction(bool commit)
        {
            if (!commit)
                foreach (PersistEntity created in Transaction.Created) Instances.Remove(created);
            Transaction = null;
        }

        /// <summary>Removes an instance and every reference to it (in lists it is taken out, elsewhere unset).</summary>
        public void Delete(IPersistEntity entity)
        {
            CheckTransaction();
            if (entity is not PersistEntity removed || !Instances.Remove(removed)) return;
            removed.Model = null;
            foreach (PersistEntity other in Instances.Cast<PersistEntity>())
                foreach (PropertyInfo attribute in PersistEntity.AttributesOf(other.GetType()))
                {
                    object value = attribute.GetValue(other);
                    if (ReferenceEquals(value, removed)) attribute.SetValue(other, null);
                    else if (value is IList list) RemoveFrom(list, removed);
                }
        }

        private static void RemoveFrom(IList list, object removed)
        {
            for (int i = list.Count - 1; i >= 0; i--)
                if (ReferenceEquals(list[i], removed)) list.RemoveAt(i);
                else if (list[i] is IList inner) RemoveFrom(inner, removed);
        }

        /// <summary>Writes the model as an IFC STEP physical file.</summary>
        public void SaveAs(string path)
        {
            using var writer = new StreamWriter(path, false, new System.Text.UTF8Encoding(false));
            StepWriter.Write(this, Path.GetFileName(path), writer);
        }

        public void Dispose()
        {
            if (Transaction != null) EndTransaction(false);
        }
    }

    internal sealed class Transaction(IfcStore model, string name) : ITransaction
    {
        private bool done;
        public string Name { get; } = name;
        public List<IPersistEntity> Created { get; } = new();
        public void Commit() { if (!done) { done = true; model.EndTransaction(true); } }
        public void Dispose() { if (!done) { done = true; model.EndTransaction(false); } }
    }
}
