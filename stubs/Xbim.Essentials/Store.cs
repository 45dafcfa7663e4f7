// Stand-in for the Xbim IFC toolkit: the store, its entity collection and transactions (Xbim.Common, Xbim.Ifc,
// Xbim.IO). The model lives in memory; SaveAs writes every entity the code created as one STEP line.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using Xbim.Common.Step21;

namespace Xbim.Common
{
    public enum ProjectUnits { SIUnitsUK, SIUnitsMetres }

    public interface IPersistEntity
    {
        int EntityLabel { get; }
        IModel Model { get; }
    }

    public interface IModel
    {
        IEntityCollection Instances { get; }
    }

    public interface ITransaction : IDisposable
    {
        void Commit();
        void RollBack();
    }

    public interface IEntityCollection : IEnumerable<IPersistEntity>
    {
        IPersistEntity New(Type t);
        T New<T>() where T : IPersistEntity;
        T New<T>(Action<T> init) where T : IPersistEntity;
        IEnumerable<T> OfType<T>();
        int Count { get; }
    }

    /// <summary>Base of every entity: its label in the file and the model that holds it.</summary>
    public abstract partial class PersistEntity : IPersistEntity
    {
        public int EntityLabel { get; internal set; }
        public IModel Model { get; internal set; }
    }
}

namespace Xbim.Common.Exceptions
{
    public partial class XbimException : Exception
    {
        public XbimException(string message) : base(message) { }
    }
}

namespace Xbim.Common.Step21
{
    public enum XbimSchemaVersion { Ifc4, Ifc4x1, Ifc2X3, Ifc4x3, Cobie2X4, Unsupported }

    public partial class StepFileName
    {
        public string Name { get; set; } = string.Empty;
        public string TimeStamp { get; set; } = DateTime.Now.ToString("s", CultureInfo.InvariantCulture);
        public List<string> AuthorName { get; } = new List<string>();
        public List<string> Organization { get; } = new List<string>();
        public string PreprocessorVersion { get; set; } = string.Empty;
        public string OriginatingSystem { get; set; } = string.Empty;
        public string AuthorizationName { get; set; } = string.Empty;
    }

    public partial class StepFileDescription
    {
        public List<string> Description { get; } = new List<string>();
        public string ImplementationLevel { get; set; } = "2;1";
    }

    public partial class StepFileHeader
    {
        public StepFileName FileName { get; } = new StepFileName();
        public StepFileDescription FileDescription { get; } = new StepFileDescription();
        public List<string> SchemaVersion { get; } = new List<string>();
    }
}

namespace Xbim.IO
{
    public enum StorageType { Ifc, IfcXml, IfcZip, Xbim, Stp }
    public enum XbimStoreType { InMemoryModel, EsentDatabase }
}

namespace Xbim.Ifc
{
    using Xbim.Common;
    using Xbim.IO;

    public partial class XbimEditorCredentials
    {
        public string ApplicationDevelopersName { get; set; } = string.Empty;
        public string ApplicationFullName { get; set; } = string.Empty;
        public string ApplicationIdentifier { get; set; } = string.Empty;
        public string ApplicationVersion { get; set; } = string.Empty;
        public string EditorsFamilyName { get; set; } = string.Empty;
        public string EditorsGivenName { get; set; } = string.Empty;
        public string EditorsOrganisationName { get; set; } = string.Empty;
    }

    internal sealed partial class EntityCollection : IEntityCollection
    {
        private readonly IfcStore _model;
        internal readonly List<PersistEntity> Items = new List<PersistEntity>();
        private int _nextLabel = 1;
        internal EntityCollection(IfcStore model) { _model = model; }

        public IPersistEntity New(Type t)
        {
            if (t == null) throw new ArgumentNullException(nameof(t), "No entity type given.");
            var e = (PersistEntity)Activator.CreateInstance(t);
            e.EntityLabel = _nextLabel++;
            e.Model = _model;
            Items.Add(e);
            _model.CurrentTransaction?.Created.Add(e);
            return e;
        }
        public T New<T>() where T : IPersistEntity { return (T)New(typeof(T)); }
        public T New<T>(Action<T> init) where T : IPersistEntity { var e = New<T>(); init?.Invoke(e); return e; }
        public IEnumerable<T> OfType<T>() { return Items.OfType<T>().ToList(); }
        public int Count { get { return Items.Count; } }
        public IEnumerator<IPersistEntity> GetEnumerator() { return Items.Cast<IPersistEntity>().GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    /// <summary>A change set: entities made inside it are taken out again unless it is committed.</summary>
    public partial class XbimReadWriteTransaction : ITransaction
    {
        private readonly IfcStore _model;
        private bool _done;
        internal readonly List<PersistEntity> Created = new List<PersistEntity>();
        public string Name { get; }
        internal XbimReadWriteTransaction(IfcStore model, string name) { _model = model; Name = name; }
        public void Commit() { _done = true; _model.CurrentTransaction = null; }
        public void RollBack()
        {
            foreach (var e in Created) _model.Entities.Items.Remove(e);
            _done = true; _model.CurrentTransaction = null;
        }
        public void Dispose() { if (!_done) RollBack(); }
    }

    /// <summary>An IFC model held in memory.</summary>
    public partial class IfcStore : IModel, IDisposable
    {
        internal readonly EntityCollection Entities;
        internal XbimReadWriteTransaction CurrentTransaction;

        private IfcStore(XbimEditorCredentials credentials, XbimSchemaVersion schema)
        {
            Entities = new EntityCollection(this);
            Credentials = credentials ?? new XbimEditorCredentials();
            SchemaVersion = schema;
            Header.FileName.OriginatingSystem = Credentials.ApplicationFullName;
            Header.FileName.PreprocessorVersion = Credentials.ApplicationVersion;
            Header.SchemaVersion.Add(SchemaName(schema));
        }

        public static IfcStore Create(XbimEditorCredentials credentials, XbimSchemaVersion schema, XbimStoreType storageType)
        {
            return new IfcStore(credentials, schema);
        }

        public static IfcStore Create(XbimSchemaVersion schema, XbimStoreType storageType) { return Create(null, schema, storageType); }

        public XbimEditorCredentials Credentials { get; }
        public XbimSchemaVersion SchemaVersion { get; }
        public StepFileHeader Header { get; } = new StepFileHeader();
        public IEntityCollection Instances { get { return Entities; } }

        public ITransaction BeginTransaction(string name)
        {
            if (CurrentTransaction != null) throw new InvalidOperationException("A transaction is already open.");
            CurrentTransaction = new XbimReadWriteTransaction(this, name);
            return CurrentTransaction;
        }

        public void Delete(IPersistEntity entity) { Entities.Items.Remove(entity as PersistEntity); }

        public void SaveAs(string fileName, StorageType? storageType = null)
        {
            using (var w = new StreamWriter(fileName, false, new UTF8Encoding(false)))
                StepWriter.Write(this, w);
        }

        public void Dispose() { }

        internal static string SchemaName(XbimSchemaVersion v)
        {
            switch (v)
            {
                case XbimSchemaVersion.Ifc2X3: return "IFC2X3";
                case XbimSchemaVersion.Ifc4x3: return "IFC4X3";
                case XbimSchemaVersion.Ifc4x1: return "IFC4X1";
                default: return "IFC4";
            }
        }
    }

    /// <summary>Writes a model as an ISO 10303-21 (STEP) text file: header, then one line per entity.</summary>
    internal static partial class StepWriter
    {
        internal static void Write(IfcStore model, TextWriter w)
        {
            var h = model.Header;
            w.WriteLine("ISO-10303-21;");
            w.WriteLine("HEADER;");
            w.WriteLine("FILE_DESCRIPTION(({0}),{1});", string.Join(",", h.FileDescription.Description.Select(Str)), Str(h.FileDescription.ImplementationLevel));
            w.WriteLine("FILE_NAME({0},{1},({2}),({3}),{4},{5},{6});", Str(h.FileName.Name), Str(h.FileName.TimeStamp),
                string.Join(",", h.FileName.AuthorName.Select(Str)), string.Join(",", h.FileName.Organization.Select(Str)),
                Str(h.FileName.PreprocessorVersion), Str(h.FileName.OriginatingSystem), Str(h.FileName.AuthorizationName));
            w.WriteLine("FILE_SCHEMA(({0}));", string.Join(",", h.SchemaVersion.Select(Str)));
            w.WriteLine("ENDSEC;");
            w.WriteLine("DATA;");
            foreach (var e in model.Entities.Items)
                w.WriteLine("#{0}={1}({2});", e.EntityLabel, EntityName(e.GetType()), string.Join(",", Attributes(e).Select(Value)));
            w.WriteLine("ENDSEC;");
            w.WriteLine("END-ISO-10303-21;");
        }

        /// <summary>STEP name of an entity class: IFC + its name without a leading "Ifc", in capitals.</summary>
        internal static string EntityName(Type t)
        {
            while (t.BaseType != null && t.BaseType != typeof(PersistEntity) && t.Namespace != "Xbim.Ifc.Entities") t = t.BaseType;
            var n = t.Name;
            if (n.StartsWith("Ifc", StringComparison.Ordinal)) n = n.Substring(3);
            return "IFC" + n.ToUpperInvariant();
        }

        /// <summary>Attribute values in declaration order, base class first.</summary>
        private static IEnumerable<object> Attributes(PersistEntity e)
        {
            var chain = new List<Type>();
            for (var t = e.GetType(); t != null && t != typeof(PersistEntity); t = t.BaseType) chain.Insert(0, t);
            foreach (var t in chain)
                foreach (var p in t.GetProperties(BindingFlags.Public | BindingFlags.Instance | BindingFlags.DeclaredOnly)
                                   .Where(p => p.GetIndexParameters().Length == 0 && p.GetCustomAttribute<NotStepAttribute>() == null)
                                   .OrderBy(p => p.MetadataToken))
                    yield return p.GetValue(e);
        }

        internal static string Value(object v)
        {
            if (v == null) return "$";
            var s = v as string; if (s != null) return Str(s);
            if (v is bool) return (bool)v ? ".T." : ".F.";
            if (v is Enum) return "." + v.ToString().ToUpperInvariant() + ".";
            if (v is double || v is float || v is decimal) return Real(Convert.ToDouble(v, CultureInfo.InvariantCulture));
            if (v is int || v is long) return Convert.ToString(v, CultureInfo.InvariantCulture);
            var pe = v as PersistEntity; if (pe != null) return "#" + pe.EntityLabel;
            var m = v as Xbim.Ifc4.Interfaces.IIfcValue; if (m != null) return m.ToStep();
            var en = v as IEnumerable;
            if (en != null) return "(" + string.Join(",", en.Cast<object>().Select(Value)) + ")";
            return Str(v.ToString());
        }

        internal static string Real(double d)
        {
            var r = d.ToString("R", CultureInfo.InvariantCulture);
            if (r.IndexOfAny(new[] { '.', 'E', 'N', 'I' }) < 0) r += ".";
            return r;
        }

        internal static string Str(string s) { return s == null ? "$" : "'" + s.Replace("'", "''") + "'"; }
    }

    /// <summary>Marks a property that is not an attribute of the entity in the file.</summary>
    [AttributeUsage(AttributeTargets.Property)]
    internal sealed partial class NotStepAttribute : Attribute { }
}
