// Stand-in for the host platform's data layer (Jade.Data, Jade.Data.Entities): NHibernate 5.7.0
// over SQLite files, one file a schema ([dbo] and [ext]) attached to each new connection.
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.IO;
using System.Text.RegularExpressions;
using System.Threading;
using System.Threading.Tasks;
using Jade.Core.Internals;
using Jade.Data.Entities;
using NHibernate;
using NHibernate.Cfg;
using NHibernate.Connection;
using NHibernate.Dialect;
using NHibernate.Driver;
using NHibernate.Engine;
using NHibernate.Id;
using NHibernate.Mapping.ByCode;
using ProspectDirector.Core.Extensions;

namespace Jade.Data
{
    /// <summary>Opens the host database in a folder and sets up the host schema.</summary>
    public static class HostDatabase
    {
        private static ISessionFactory _Factory;

        internal static string Folder { get; private set; }

        public static void Open(string folder)
        {
            Folder = Directory.CreateDirectory(folder).FullName;
            var cfg = new Configuration().DataBaseIntegration(db =>
            {
                db.Dialect<HostDialect>();
                db.Driver<SqliteDriver>();
                db.ConnectionProvider<AttachingConnectionProvider>();
                db.ConnectionString = "Data Source=:memory:;Default Timeout=30";
            });
            cfg.AddMapping(Mappings());
            _Factory = cfg.BuildSessionFactory();
            using (new CoreSession())
            using (new CoreTransaction())
                CurrentSession.CreateSQLQuery(ResourceLoader.GetContent(typeof(HostDatabase), "host.sql"), false).ExecuteUpdate();
        }

        internal static ISession OpenSession() => _Factory.OpenSession();

        private static NHibernate.Cfg.MappingSchema.HbmMapping Mappings()
        {
            var m = new ModelMapper();
            m.Class<EntityType>(c =>
            {
                c.Schema("dbo"); c.Table("Entity_Type"); c.Lazy(false);
                c.Id(x => x.Id, i => i.Column("EntityTypeID"));
                c.Property(x => x.CustomId, p => p.Column("CustomID"));
                c.Property(x => x.Name);
            });
            m.Class<EntityBase>(c =>
            {
                c.Schema("dbo"); c.Table("Entity"); c.Lazy(false);
                c.Id(x => x.Id, i => { i.Column("EntityID"); i.Generator(new NextEntityIdDef()); });
                c.Property(x => x.Name);
                c.Property(x => x.Status);
                c.ManyToOne(x => x.EntityType, r => { r.Column("EntityTypeID"); r.Lazy(LazyRelation.NoLazy); });
                c.Bag(x => x.Components, b => { b.Key(k => k.Column("ParentID")); b.Cascade(NHibernate.Mapping.ByCode.Cascade.Persist); }, r => r.OneToMany());
            });
            m.Class<SelectionListItem>(c =>
            {
                c.Schema("dbo"); c.Table("SelectionListItem"); c.Lazy(false);
                c.Id(x => x.Id, i => i.Column("SelectionListItemID"));
                c.Property(x => x.CustomId, p => p.Column("CustomID"));
                c.Property(x => x.Name);
            });
            m.Class<Extension>(c =>
            {
                c.Schema("dbo"); c.Table("Extension"); c.Lazy(false);
                c.Id(x => x.Id, i => i.Column("ExtensionID"));
                c.Property(x => x.CustomId, p => p.Column("CustomID"));
                c.Property(x => x.TableName);
                c.Property(x => x.Multiple);
                c.ManyToOne(x => x.EntityType, r => { r.Column("EntityTypeID"); r.Lazy(LazyRelation.NoLazy); });
            });
            return m.CompileMappingForAllExplicitlyAddedEntities();
        }
    }

    /// <summary>The current thread's host session, opened by CoreSession.</summary>
    public static class CurrentSession
    {
        [ThreadStatic] private static ISession _Session;

        private static readonly Regex Top = new Regex(@"^(\s*SELECT\s+)TOP\s+(\d+)\s+", RegexOptions.IgnoreCase);

        internal static ISession Session
        {
            get => _Session ?? throw new InvalidOperationException("No core session is open.");
            set => _Session = value;
        }

        internal static bool IsOpen => _Session != null;

        /// <summary>A native SQL query; SQL Server's SELECT TOP n becomes SQLite's LIMIT n.</summary>
        public static ISQLQuery CreateSQLQuery(string sql, bool cacheable)
        {
            var top = Top.Match(sql);
            if (top.Success)
                sql = Top.Replace(sql, "$1", 1) + " LIMIT " + top.Groups[2].Value;
            var query = Session.CreateSQLQuery(sql);
            query.SetCacheable(cacheable);
            return query;
        }

        public static void Flush() => Session.Flush();
    }

    /// <summary>Opens the thread's host session, or joins the one already open.</summary>
    public sealed class CoreSession : IDisposable
    {
        private readonly ISession _Own;

        public CoreSession()
        {
            if (!CurrentSession.IsOpen)
                CurrentSession.Session = _Own = HostDatabase.OpenSession();
        }

        public void Dispose()
        {
            if (_Own == null) return;
            CurrentSession.Session = null;
            _Own.Dispose();
        }
    }

    /// <summary>
    /// Begins a transaction on the current session, or joins the one under way. One that is
    /// neither committed nor rolled back commits when it is disposed.
    /// </summary>
    public sealed class CoreTransaction : IDisposable
    {
        private readonly ITransaction _Own;

        public CoreTransaction()
        {
            var session = CurrentSession.Session;
            if (session.GetCurrentTransaction()?.IsActive != true)
                _Own = session.BeginTransaction();
        }

        public void Commit() => _Own?.Commit();

        public void Rollback() => _Own?.Rollback();

        public void Dispose()
        {
            if (_Own == null) return;
            if (_Own.IsActive) _Own.Commit();
            _Own.Dispose();
        }
    }

    /// <summary>SQLiteDialect that names a table of an attached database schema.table.</summary>
    public sealed class HostDialect : SQLiteDialect
    {
        public override string Qualify(string catalog, string schema, string table) =>
            string.IsNullOrEmpty(schema) ? table : schema + "." + table;
    }

    /// <summary>Mono's own SQLite provider, Mono.Data.Sqlite.</summary>
    public sealed class SqliteDriver : ReflectionBasedDriver
    {
        public SqliteDriver() : base("Mono.Data.Sqlite",
            "Mono.Data.Sqlite, Version=4.0.0.0, Culture=neutral, PublicKeyToken=0738eb9f132ed756",
            "Mono.Data.Sqlite.SqliteConnection", "Mono.Data.Sqlite.SqliteCommand") { }

        public override bool UseNamedPrefixInSql => true;
        public override bool UseNamedPrefixInParameter => true;
        public override string NamedPrefix => "@";
        public override bool SupportsMultipleOpenReaders => false;
    }

    /// <summary>Attaches the file of each schema to every new connection.</summary>
    public sealed class AttachingConnectionProvider : DriverConnectionProvider
    {
        public override DbConnection GetConnection(string connectionString)
        {
            var connection = base.GetConnection(connectionString);
            foreach (var schema in new[] { "dbo", "ext" })
                using (var cmd = connection.CreateCommand())
                {
                    cmd.CommandText = "ATTACH DATABASE @file AS " + schema;
                    var file = cmd.CreateParameter();
                    file.ParameterName = "@file";
                    file.Value = Path.Combine(HostDatabase.Folder, schema + ".db");
                    cmd.Parameters.Add(file);
                    cmd.ExecuteNonQuery();
                }
            return connection;
        }
    }

    /// <summary>Next entity id read from the table in the session's transaction, so rows added by
    /// other programs are seen.</summary>
    public sealed class NextEntityId : IIdentifierGenerator
    {
        public object Generate(ISessionImplementor session, object obj)
        {
            using (var cmd = session.ConnectionManager.CreateCommand())
            {
                cmd.CommandText = "SELECT COALESCE(MAX(EntityID), 0) + 1 FROM dbo.Entity";
                return Convert.ToInt32(cmd.ExecuteScalar());
            }
        }

        public Task<object> GenerateAsync(ISessionImplementor session, object obj, CancellationToken cancellationToken) =>
            Task.FromResult(Generate(session, obj));
    }

    internal sealed class NextEntityIdDef : IGeneratorDef
    {
        public string Class => typeof(NextEntityId).AssemblyQualifiedName;
        public object Params => null;
        public Type DefaultReturnType => typeof(int);
        public bool SupportedAsCollectionElementId => false;
    }
}

namespace Jade.Data.Entities
{
    public abstract class PersistableBase<T, TId> where T : PersistableBase<T, TId>
    {
        public virtual TId Id { get; protected set; }

        public static T Load(TId id) => CurrentSession.Session.Get<T>(id);
    }

    public abstract class ElementWithCustomId<T, TId> : PersistableBase<T, TId> where T : ElementWithCustomId<T, TId>
    {
        public virtual string CustomId { get; set; }

        public static T Load(string customId) =>
            CurrentSession.Session.QueryOver<T>().Where(x => x.CustomId == customId).SingleOrDefault();
    }

    public class EntityType : ElementWithCustomId<EntityType, int>
    {
        public virtual string Name { get; set; }

        /// <summary>A new active entity of this type; it is saved once added to a parent's Components.</summary>
        public virtual EntityBase CreateEntity(string name) =>
            new EntityBase { EntityType = this, Name = name, Status = 1 };
    }

    public class EntityBase : PersistableBase<EntityBase, int>
    {
        public virtual string Name { get; set; }
        public virtual int Status { get; set; }
        public virtual EntityType EntityType { get; set; }
        public virtual IList<EntityBase> Components { get; protected set; } = new List<EntityBase>();
    }
}
