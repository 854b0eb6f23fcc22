// Stand-in for the host platform's extension data (ProspectDirector.Core.Extensions): selection
// lists, and extensions, each bound to an entity type and kept in a table of the [ext] schema,
// keyed by entity and row.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using Jade.Data;
using Jade.Data.Entities;
using NHibernate;
using ProspectDirector.Core.Extensions.Objects;

namespace ProspectDirector.Core.Extensions
{
    public class SelectionListItem : PersistableBase<SelectionListItem, int>
    {
        public virtual string CustomId { get; set; }
        public virtual string Name { get; set; }
    }

    public class Extension : ElementWithCustomId<Extension, int>
    {
        public virtual EntityType EntityType { get; set; }
        public virtual string TableName { get; set; }

        /// <summary>An entity holds any number of rows of this extension, not just one.</summary>
        public virtual bool Multiple { get; set; }
    }

    public static class ExtensionDAO
    {
        public static void Delete(Extension extension, int entityId, int rowId) =>
            CurrentSession.CreateSQLQuery($"DELETE FROM [ext].[{extension.TableName}] WHERE [EntityID] = :entity AND [RowID] = :row", false)
                .SetInt32("entity", entityId).SetInt32("row", rowId).ExecuteUpdate();
    }
}

namespace ProspectDirector.Core.Extensions.Objects
{
    /// <summary>Binds a property to a column of an extension, both named by custom id.</summary>
    [AttributeUsage(AttributeTargets.Property)]
    public sealed class Column : Attribute
    {
        public Column(string extensionId, string columnId)
        {
            ExtensionId = extensionId;
            ColumnId = columnId;
        }

        public string ExtensionId { get; }
        public string ColumnId { get; }

        /// <summary>The table column of a column id: "license.count.full" is LicenseCountFull.</summary>
        public string Name => string.Concat(ColumnId.Split('-', '.').Select(p => char.ToUpperInvariant(p[0]) + p.Substring(1)));
    }

    /// <summary>Loads and saves objects whose properties carry Column attributes. Saves are
    /// written when the session is flushed.</summary>
    public sealed class ObjectSession
    {
        private static readonly ConcurrentDictionary<Type, Map> Maps = new ConcurrentDictionary<Type, Map>();

        private readonly List<Action> _Pending = new List<Action>();

        /// <summary>
        /// The object of an entity's row (row 0: its first row); a blank object when the entity's
        /// type carries the extension but no row is stored, Nothing when it does not carry it.
        /// </summary>
        public T Load<T>(int entityId, int rowId) where T : class
        {
            var map = MapOf(typeof(T));
            var extension = ElementWithCustomId<Extension, int>.Load(map.Extension);
            var entity = PersistableBase<EntityBase, int>.Load(entityId);
            if (extension == null || entity == null || entity.EntityType.Id != extension.EntityType.Id) return null;

            var columns = string.Join(", ", map.Columns.Select(c => "[" + c.Name + "]"));
            var row = (object[])Where(CurrentSession.CreateSQLQuery(
                $"SELECT [RowID], {columns} FROM [ext].[{extension.TableName}] WHERE [EntityID] = :entity" +
                (rowId > 0 ? " AND [RowID] = :row" : "") + " ORDER BY [RowID] LIMIT 1", false), entityId, rowId).UniqueResult();

            var value = (T)Activator.CreateInstance(typeof(T), true);
            for (var i = 0; row != null && i < map.Columns.Count; i++)
            {
                var column = map.Columns[i];
                if (row[i + 1] != null)
                    column.Property.SetValue(value, Convert.ChangeType(row[i + 1], column.Type, CultureInfo.InvariantCulture));
            }
            return value;
        }

        /// <summary>
        /// Saves the object as the entity's row rowId. Row 0 is the entity's one row of an
        /// extension that keeps one (added when missing) and a new row of one that keeps many.
        /// </summary>
        public void Save(object value, int entityId, int rowId) => _Pending.Add(() => Write(value, entityId, rowId));

        public void Flush()
        {
            foreach (var write in _Pending) write();
            _Pending.Clear();
            CurrentSession.Flush();
        }

        private static void Write(object value, int entityId, int rowId)
        {
            var map = MapOf(value.GetType());
            var extension = ElementWithCustomId<Extension, int>.Load(map.Extension);
            var table = "[ext].[" + extension.TableName + "]";
            var updated = 0;
            if (rowId > 0 || !extension.Multiple)
            {
                var row = rowId > 0 ? ":row" : $"(SELECT MIN([RowID]) FROM {table} WHERE [EntityID] = :entity)";
                updated = Values(CurrentSession.CreateSQLQuery(
                    $"UPDATE {table} SET {string.Join(", ", map.Columns.Select((c, i) => $"[{c.Name}] = :p{i}"))} WHERE [EntityID] = :entity AND [RowID] = {row}", false),
                    map, value, entityId, rowId).ExecuteUpdate();
            }
            if (updated == 0 && rowId == 0)
                Values(CurrentSession.CreateSQLQuery(
                    $"INSERT INTO {table} ([EntityID], [RowID], {string.Join(", ", map.Columns.Select(c => "[" + c.Name + "]"))}) " +
                    $"SELECT :entity, COALESCE(MAX([RowID]), 0) + 1, {string.Join(", ", map.Columns.Select((c, i) => ":p" + i))} FROM {table} WHERE [EntityID] = :entity", false),
                    map, value, entityId, rowId).ExecuteUpdate();
        }

        private static IQuery Where(IQuery query, int entityId, int rowId)
        {
            query.SetInt32("entity", entityId);
            if (rowId > 0) query.SetInt32("row", rowId);
            return query;
        }

        private static IQuery Values(IQuery query, Map map, object value, int entityId, int rowId)
        {
            for (var i = 0; i < map.Columns.Count; i++)
            {
                var column = map.Columns[i];
                query.SetParameter("p" + i, column.Property.GetValue(value), NHibernateUtil.GuessType(column.Type));
            }
            return Where(query, entityId, rowId);
        }

        private static Map MapOf(Type type) => Maps.GetOrAdd(type, t => new Map(t));

        /// <summary>A type's extension and its columns: property, table column and value type.</summary>
        private sealed class Map
        {
            public Map(Type type)
            {
                var columns = type.GetProperties(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic)
                    .Select(p => (Property: p, Column: p.GetCustomAttribute<Column>()))
                    .Where(c => c.Column != null).ToList();
                Extension = columns[0].Column.ExtensionId;
                Columns = columns.Select(c => (c.Property, c.Column.Name,
                    Nullable.GetUnderlyingType(c.Property.PropertyType) ?? c.Property.PropertyType)).ToList();
            }

            public string Extension { get; }
            public List<(PropertyInfo Property, string Name, Type Type)> Columns { get; }
        }
    }
}
