/*
 * Holds an in-memory table of rows, each an object array, under a list of typed columns. Table
 * keeps rows in order with a reverse map from row object to index, which TableRow.FID queries.
 * Columns can only be added before any row exists, since each row's array is sized to the column
 * count when the row is created. Rows may be preallocated as null slots and filled later with
 * SetRow.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Utility.Extensions;

namespace Utility.Memory
{
    public class Table
    {
        readonly List<TableRow> _rows;
        /// <summary>
        /// Keyed by reference, since TableRow does not override Equals or GetHashCode. Null slots
        /// are never entered.
        /// </summary>
        readonly Dictionary<TableRow, int> _rowIndexMap;

        readonly List<TableColumn> _columns;

        public IReadOnlyList<TableRow> Rows => _rows;
        public IReadOnlyList<TableColumn> Columns => _columns;

        public Table()
        {
            _rows = new List<TableRow>();
            _rowIndexMap = new Dictionary<TableRow, int>();
            _columns = new List<TableColumn>();
        }
        public TableColumn GetColumn(string name)
        {
            return Columns.FirstOrDefault(c => c.Name == name);
        }
        public int AddColumn(string name, Type t)
        {
            return AddColumn(new TableColumn(name, t, false));
        }
        /// <summary>
        /// Returns the new column's index.
        /// </summary>
        public int AddColumn(TableColumn column)
        {
            if (_rows.Count > 0)
            {
                throw new Exception("Cannot currently add columns when rows exist already");
            }
            _columns.Add(column);
            return _columns.Count - 1;
        }
        /// <summary>
        /// Adds rows until the table has nRows; when it already has that many or more, nothing
        /// happens. Example: with 3 rows, Presize(5) adds 2.
        /// </summary>
        public void Presize(int nRows)
        {
            int numToAdd = nRows - _rows.Count;
            for (int iRow = 0; iRow < numToAdd; ++iRow)
            {
                AddNewRow();
            }
        }
        /// <summary>
        /// Reserves null slots without index entries. They are filled by SetRow, and Rows yields
        /// null for them until then.
        /// </summary>
        public void PresizeNull(int nRows)
        {
            int numToAdd = nRows - _rows.Count;
            for (int iRow = 0; iRow < numToAdd; ++iRow)
            {
                _rows.Add(null);
            }
        }
        public TableRow AddNewRow()
        {
            var newRow = new TableRow(this);
            _rowIndexMap[newRow] = _rows.Count;
            _rows.Add(newRow);
            return newRow;
        }
        /// <summary>
        /// The data array is stored as given; its length is not checked against the column count.
        /// </summary>
        public TableRow AddNewRow(object[] data)
        {
            var newRow = new TableRow(this, data);
            _rowIndexMap[newRow] = _rows.Count;
            _rows.Add(newRow);
            return newRow;
        }

        /// <summary>
        /// rowIdx must already exist, for example from PresizeNull. The replaced row leaves the
        /// index map, so its FID becomes -1.
        /// </summary>
        public void SetRow(int rowIdx, object[] data)
        {
            var newRow = new TableRow(this, data);
            if (_rows[rowIdx] != null) _rowIndexMap.Remove(_rows[rowIdx]);
            _rows[rowIdx] = newRow;
            _rowIndexMap[newRow] = rowIdx;
        }
        
        /// <summary>
        /// Returns -1 for rows not in the map, such as replaced rows or rows of another table.
        /// </summary>
        public int GetFID(TableRow row)
        {
            if (_rowIndexMap.TryGetValue(row, out int irow))
            {
                return irow;
            }
            return -1;
        }
    }
    public class TableColumn
    {
        public string Name { get; }
        public Type Type { get; }
        public bool IsReadOnly { get; }
        public TableColumn(string columnName, Type columnType, bool isReadOnly)
        {
            Name = columnName;
            Type = columnType;
            IsReadOnly = isReadOnly;
        }
    }
    public class TableRow
    {
        public int FID => Table.GetFID(this);
        public Table Table { get; }

        /// <summary>
        /// This cannot be changed, but the object contents can...
        /// </summary>
        public object[] ItemArray { get; }

        public TableRow(Table parent)
        {
            Table = parent ?? throw new ArgumentNullException("parent");
            ItemArray = new object[Table.Columns.Count];
        }
        public TableRow(Table parent, object[] data)
        {
            Table = parent ?? throw new ArgumentNullException("parent");
            ItemArray = data;
        }
        public object Value(string columnName)
        {
            throw new NotImplementedException();
        }
        /// <summary>
        /// Returns fallbackValue for null. Otherwise it does an unboxing cast that throws
        /// InvalidCastException unless T matches the stored type; a boxed int read as long, for
        /// example, throws.
        /// </summary>
        public T ValueAs<T>(string columnName, T fallbackValue = default)
        {
            var result = Value(columnName);
            if (result == null) return fallbackValue;
            return (T)result;
        }
        /// <summary>
        /// Throws if the column is missing or marked read-only.
        /// </summary>
        public void SetValue(string columnName, object value)
        {
            var storage = GetEnsureColumn(columnName);
            if (storage.IsReadOnly)
            {
                throw new ReadOnlyException(nameof(columnName));
            }
        }
        TableColumn GetEnsureColumn(string columnName)
        {
            var column = Table.GetColumn(columnName);
            if (column == null)
            {
                throw new Exception("Column " + columnName.InDoubleQuotes() + " not found.");
            }
            return column;
        }
    }
}
