// Stand-in for the host platform's extensions: tables of columns that hold values for an
// entity, one row for a property extension and many for a list, kept in the in-memory store.
using System;
using System.Collections.Generic;
using System.Linq;
using HostStandIn;
using Newtonsoft.Json;
using ProspectDirector.Core.Extensions;

namespace HostStandIn {
    public sealed class ExtensionRow {
        public int ExtensionId { get; set; }
        public int EntityId { get; set; }
        public int RowId { get; set; }
        public Dictionary<int, object> Values { get; set; } = new Dictionary<int, object>();
    }
}

namespace ProspectDirector.Core.Extensions {
    public sealed class Extension {
        public int Id { get; set; }
        public string CustomId { get; set; }
        public bool IsList { get; set; }
        public List<ExtensionColumn> Columns { get; set; } = new List<ExtensionColumn>();

        public static Extension Load(string customId) =>
            HostStore.Data.Extensions.FirstOrDefault(e => string.Equals(e.CustomId, customId, StringComparison.OrdinalIgnoreCase));
    }

    public sealed class ExtensionColumn {
        public int Id { get; set; }
        public string CustomId { get; set; }
        public string Name { get; set; }
        public string ColumnClass { get; set; }
        public List<ListItem> ListItems { get; set; } = new List<ListItem>();

        // The column's kind as a user reads it, e.g. "Boolean" for a BooleanColumn.
        [JsonIgnore]
        public ColumnTypeInfo ColumnType => new ColumnTypeInfo(ColumnClass.EndsWith("Column") ? ColumnClass.Substring(0, ColumnClass.Length - 6) : ColumnClass);
    }

    public sealed class ColumnTypeInfo {
        internal ColumnTypeInfo(string name) {
            Name = name;
        }

        public string Name { get; }
    }

    public sealed class ListItem {
        public int Id { get; set; }
        public string Name { get; set; }
    }

    public sealed class ExtensionSession {
        static readonly ExtensionSession Current = new ExtensionSession();

        public static ExtensionSession GetCurrent() => Current;

        public ExtensionDAL GetDAL(int entityID) => new ExtensionDAL(entityID);
    }

    // The property rows of one entity; values written through its DAOs are stored on Flush.
    public sealed class ExtensionDAL {
        readonly Dictionary<int, ExtensionDAO> daos = new Dictionary<int, ExtensionDAO>();

        internal ExtensionDAL(int entityID) {
            EntId = entityID;
        }

        public int EntId { get; }

        public ExtensionDAO GetDAO(Extension ext) {
            if (!daos.TryGetValue(ext.Id, out var dao)) {
                var row = ExtensionDAO.ListRowIDs(ext, EntId).FirstOrDefault();
                daos[ext.Id] = dao = new ExtensionDAO(ext, EntId, row);
            }
            return dao;
        }

        public void Flush() {
            foreach (var dao in daos.Values) dao.Flush();
        }
    }

    // One row of an extension; a row id of 0 makes a new row on Flush.
    public sealed class ExtensionDAO {
        readonly Extension extension;
        readonly int entityID;
        readonly Dictionary<int, object> values = new Dictionary<int, object>();
        int rowID;

        public ExtensionDAO(Extension ext, int entityID, int rowID) {
            extension = ext;
            this.entityID = entityID;
            this.rowID = rowID;
        }

        public void SetObject(int columnID, object value) => values[columnID] = value;

        public void Flush() {
            var rows = HostStore.Data.ExtensionRows;
            var row = rows.FirstOrDefault(r => r.ExtensionId == extension.Id && r.EntityId == entityID && r.RowId == rowID);
            if (row == null) {
                row = new ExtensionRow { ExtensionId = extension.Id, EntityId = entityID, RowId = rowID = HostStore.NextId(rows, r => r.RowId) };
                rows.Add(row);
            }
            foreach (var pair in values) row.Values[pair.Key] = pair.Value;
            values.Clear();
        }

        public static IEnumerable<int> ListRowIDs(Extension ext, int entityID) =>
            HostStore.Data.ExtensionRows.Where(r => r.ExtensionId == ext.Id && r.EntityId == entityID).Select(r => r.RowId).OrderBy(id => id).ToList();

        public static void Delete(Extension ext, int entityID, int rowID) =>
            HostStore.Data.ExtensionRows.RemoveAll(r => r.ExtensionId == ext.Id && r.EntityId == entityID && r.RowId == rowID);
    }
}
