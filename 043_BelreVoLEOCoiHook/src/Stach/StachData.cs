/*
 * Reads one table of a column-organized Stach package into a rectangular Values grid, along with
 * header text and header formats. The constructor picks the table. InitFromTable sizes the grid
 * from the longest column and converts every cell. Headers come either from the column labels,
 * giving a single header row, or from a separate header table, which is loaded as a nested
 * StachData. Columns follow the order of the table definition. A format is looked up first on the
 * cell, then on the row, then on the column definition. Row and column metadata is resolved
 * through location ids to item values.
 */
using BelreVo.Protobuf.Stach.V2;
using BelreVo.Protobuf.Stach.V2.Table;
using BelreVo.Utilities.Atlas;
using Google.Protobuf.Collections;
using Google.Protobuf.WellKnownTypes;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.LEO.CoiHook.Stach
{
    public class StachData : IStachData
    {
        private readonly Table _table;
        private readonly Package _package;

        private ColumnData[] _orderedColumnData;

        public StachType TableType
        {
            get
            {
                return StachType.ColumnOrganized;
            }
        }

        public int RowCount { get; private set; }

        public int ColCount { get; private set; }

        public object[,] Values { get; private set; }

        public object[,] Headers { get; private set; }

        public string[] RowIDs { get; private set; }

        public string[] ColumnIDs { get; private set; }

        public DataFormat[,] HeaderFormats { get; private set; }

        /// <summary>
        /// Parses the package with the protobuf JSON parser, then applies the same table choice as
        /// the constructor.
        /// </summary>
        public static StachData FromJson(string json)
        {
            var package = Package.Parser.ParseJson(json);
            return new StachData(package);
        }

        public StachData(Package package, Table table = null)
        {
            _package = package;
            // An explicit table is passed when a header table is loaded; otherwise the table is
            // chosen from the package's primary ids.
            _table = table ?? GetTableFromPackage(package);

            if (_table == null)
            {
                throw new Exception($"Could not get table from package with {package.PrimaryTableIds.Count} tables");
            }

            InitFromTable();
        }

        private Table GetTableFromPackage(Package package)
        {
            // When there are several primary tables, the one whose id equals "main" (ignoring
            // case) is used; otherwise the first primary id is used.
            if (package.PrimaryTableIds.Count > 1 && package.PrimaryTableIds.Contains("main", StringComparer.OrdinalIgnoreCase))
            {
                var mainTableId = package.PrimaryTableIds.Where(id => id.ToLower() == "main").First();
                return package.Tables[mainTableId];
            }

            return package.Tables[package.PrimaryTableIds.First()];
        }

        private void InitFromTable()
        {
            // RowCount is the value count of the longest data column.
            RowCount = GetMaxRows(_table);
            ColumnIDs = _table.Definition.Columns.Select(cdef => cdef.Id).ToArray();
            // Data columns are looked up by definition id, so Values columns follow definition
            // order. A definition with no matching data column makes the map indexer throw
            // KeyNotFoundException.
            _orderedColumnData = ColumnIDs.Select(id => _table.Data.Columns[id]).ToArray();
            var rowIds = _table.Data.Rows?.Select(cdef => cdef.Id).ToArray();
            // RowIDs stays null when the table lists no rows, rather than being an empty array.
            RowIDs = (rowIds?.Length ?? 0) > 0 ? rowIds : null;
            ColCount = _orderedColumnData.Length;

            if (RowCount == 0 || ColCount == 0)
            {
                throw new TableEmptyException($"Table must have at least one row and column. Row count: {RowCount}, Column count: {ColCount}");
            }

            Values = new object[RowCount, ColCount];

            for (int rowI = 0; rowI < RowCount; rowI++)
            {
                for (int colI = 0; colI < ColCount; colI++)
                {
                    var val = _orderedColumnData[colI].Values.Values[rowI];
                    // Each cell goes through StachUtils: numbers come out as double, and null
                    // cells stay null.
                    Values[rowI, colI] = StachUtils.QuickGetCSharpValue(val);
                }
            }

            var headerTableId = _table.Definition.HeaderTableId;
            Table headerTable;
            // When there is no header table id, or the id is not in the package, a single header
            // row is built from the column labels (the description, or the name when the
            // description is empty), together with each column definition's format.
            if (string.IsNullOrWhiteSpace(headerTableId) || !_package.Tables.TryGetValue(headerTableId, out headerTable))
            {
                var headerNames = ColumnLabels(true);
                Headers = new object[1, headerNames.Length];
                HeaderFormats = new DataFormat[1, headerNames.Length];
                for (int colI = 0; colI < headerNames.Length; colI++)
                {
                    Headers[0, colI] = headerNames[colI];
                    HeaderFormats[0, colI] = _table.Definition.Columns[colI].Format;
                }

                return;
            }

            // The header table is loaded as its own StachData. Each of its columns is one header
            // level, and each of its rows holds the headers for one main column, found through
            // that column's HeaderId. With two levels, a column whose HeaderId maps to header row
            // 3 gets Headers[0,c] = headerData.Values[3,0] and Headers[1,c] =
            // headerData.Values[3,1].
            var headerData = new StachData(_package, headerTable);
            var headerLevels = headerTable.Definition.Columns.Count;
            Headers = new object[headerLevels, ColCount];
            HeaderFormats = new DataFormat[headerLevels, ColCount];

            var rowsToHeaderRow = new Dictionary<string, int>();
            for (int i = 0; i < headerTable.Data.Rows.Count; i++)
            {
                // Dictionary.Add throws if two header rows share an id.
                rowsToHeaderRow.Add(headerTable.Data.Rows[i].Id, i);
            }

            for (int colI = 0; colI < ColCount; colI++)
            {
                var colDef = _table.Definition.Columns[colI];
                // A column without a HeaderId fills only the bottom header level with its own
                // label and leaves the levels above it null.
                if (string.IsNullOrEmpty(colDef.HeaderId))
                {
                    Headers[headerLevels - 1, colI] = LabelFromColumn(colDef, true);
                    HeaderFormats[headerLevels - 1, colI] = _table.Definition.Columns[colI].Format;
                    continue;
                }
                var headerRow = rowsToHeaderRow[colDef.HeaderId];
                for (int levelI = 0; levelI < headerLevels; levelI++)
                {
                    Headers[levelI, colI] = headerData.Values[headerRow, levelI];
                    HeaderFormats[levelI, colI] = headerData.GetFormat(headerRow, levelI);
                }
            }
        }

        /// <summary>
        /// The description takes priority. The name is used only when the description is empty and
        /// the flag is set; otherwise the description is returned even when it is empty.
        /// </summary>
        private string LabelFromColumn(ColumnDefinition column, bool useNameIfNoDescription)
        {
            if (string.IsNullOrEmpty(column.Description) && useNameIfNoDescription)
            {
                return column.Name;
            }
            return column.Description;
        }

        public string[] ColumnLabels(bool useNameIfNoDescription)
        {
            return this._table.Definition.Columns.Select(column => LabelFromColumn(column, useNameIfNoDescription)).ToArray();
        }

        public object[] ColumnDataForId(string columnId)
        {
            return _table.Data.Columns[columnId].Values.Values
                .Select(v => StachUtils.QuickGetCSharpValue(v))
                .ToArray();
        }

        public List<string> GetMetadataForRowsOrColumns(string[] rowOrColumnIds, MetadataFor layout) {

            MapField<string, ListOfMetadata> metadataCollection = layout == MetadataFor.ForColumns
                ? _table.Data.Metadata?.Locations?.Columns
                : _table.Data.Metadata?.Locations?.Rows;

            // A table without metadata for this layout returns one null per id, so the list always
            // matches the input length.
            if (metadataCollection == null) {
                return rowOrColumnIds.Select(_ => (string) null).ToList();
            }

            var result = rowOrColumnIds.Select(id => GetMetadataIdForRowColId(metadataCollection, id))
                .Select(id => GetMetadataItem(id)).ToList()
                ;
            return result;
        }

        /// <summary>
        /// Returns the text of the item's value. A blank or unknown id gives null.
        /// </summary>
        private string GetMetadataItem(string metadataId) {
            if(string.IsNullOrWhiteSpace(metadataId)) {
                return null;
            }

            if(_table.Data.Metadata.Items.TryGetValue(metadataId, out MetadataItem item)) {
                return item.Value.ToString();
            }
            return null;
        }

        /// <summary>
        /// Returns the single metadata id mapped to the row or column. More than one id throws, and
        /// a blank or unmapped id gives null.
        /// </summary>
        private string GetMetadataIdForRowColId(MapField<string, ListOfMetadata> map, string rowColId) {
            if (string.IsNullOrWhiteSpace(rowColId)) {
                return null;
            }
            if(map.TryGetValue(rowColId, out ListOfMetadata ids)) {
                if(ids.Ids.Count() > 1) {
                    throw new Exception("Too many metadata IDs");
                }
                return ids.Ids.First();
            }
            return null;
        }

        /// <summary>
        /// Looks for a cell definition at rowIndex in the column, then the row's own format, then
        /// the column definition's format. For example, for row 5 of a column with only three cell
        /// definitions, row 5's format is tried next.
        /// </summary>
        public DataFormat GetFormat(int rowIndex, int colIndex)
        {
            var cellDefinitions = _orderedColumnData[colIndex].Definitions; 
            DataFormat format = cellDefinitions.Count > rowIndex 
                ? cellDefinitions[rowIndex].Format 
                : null;
            if (format != null) return format;

            // just use row formatting
            format = _table.Data.Rows.Count > rowIndex 
                ? _table.Data.Rows[rowIndex].Format 
                : null;
            return format ?? GetColumnFormat(colIndex);
        }

        public DataFormat GetColumnFormat(int colIndex)
        {
            return _table.Definition.Columns[colIndex].Format;
        }

        /// <summary>
        /// Counts every data column, including any not listed in the definition.
        /// </summary>
        private static int GetMaxRows(Table table)
        {
            var maxRowCount = 0;
            foreach (var kvp in table.Data.Columns)
            {
                var rowCount = kvp.Value.Values.Values.Count;
                maxRowCount = Math.Max(maxRowCount, rowCount);
            }
            return maxRowCount;
        }

        public class TableEmptyException : Exception
        {
            public TableEmptyException(string message) : base(message)
            {
            }
        }
    }
}
