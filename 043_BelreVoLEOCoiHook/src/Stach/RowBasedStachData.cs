/*
 * Flattens the first table of a row-organized Stach package into one grid of plain C# values, with
 * header rows placed before data rows. Hidden data columns are dropped, and hidden header rows are
 * skipped. Row and column ids are just positions written as strings, column labels are empty
 * strings, and metadata lookups return one null per id.
 */
using BelreVo.Protobuf.Stach.V2;
using static BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types;
using BelreVo.Utilities.Atlas;
using Google.Protobuf.WellKnownTypes;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.LEO.CoiHook.Stach
{
    public class RowBasedStachData : IStachData
    {
        private readonly string[] _columnLabels;

        public StachType TableType
        {
            get
            {
                return StachType.RowOrganized;
            }
        }

        public object[,] Values { get; private set; }
        public object[,] Headers { get => null; }

        public string[] RowIDs { get; }

        public string[] ColumnIDs { get; }

        public int RowCount { get; private set; }

        public int ColCount { get; private set; }

        /// <summary>
        /// A kept data row holds its visible cells, the group level of its first cell detail (0
        /// when there is none) and the text of its "category" row metadata, if any.
        /// </summary>
        public class DataRow
        {
            public List<Value> Values;
            public int GroupLevel;
            public string Category;
        }
        private List<DataRow> _dataRows = new List<DataRow>();
        private List<List<Value>> _headerRows = new List<List<Value>>();

        public RowBasedStachData(RowOrganizedPackage package)
        {
            _table = package.Tables.Values.First();
            var rows = _table.Data.Rows;
            var columnDefinitions = _table.Definition?.Columns;

            var headerDefinitions = _table.HeadersDefinition?.Columns;

            for (int i = 0; i < rows.Count; i++)
            {
                var row = rows[i];
                // When a row has no Cells, its values are looked up in row.Values by the id of
                // each column definition, in definition order. Both row encodings therefore yield
                // a list ordered by column position.
                var valuesList = row.Cells?.Values ??
                    new Google.Protobuf.Collections.RepeatedField<Value>() { _table.Definition.Columns.Select(c => row.Values.Fields[c.Id]) };

                if (IsHeaderRow(row))
                {
                    if (!IsHidden(headerDefinitions[i])) {
                        _headerRows.Add(valuesList.ToList());
                        ColCount = Math.Max(ColCount, valuesList.Count);

                    }
                } else
                {
                    // The Where index is the cell's position, so column definition n decides
                    // whether cell n is kept. The kept cells close up: if column 1 of 3 is hidden,
                    // cells 0 and 2 become columns 0 and 1.
                    var values = valuesList
                        .Where(
                            (value, colIndex) =>
                                !IsHidden(columnDefinitions[colIndex])
                        ).ToList();

                    // ColCount is the width of the widest kept row, header or data. Narrower rows
                    // leave null cells on their right in Values.
                    ColCount = Math.Max(ColCount, values.Count);

                    DataRow dataRow = new DataRow()
                    {
                        Values = values,
                        Category = row.RowMetadata.FirstOrDefault(kv => kv.Key == "category").Value?.Value.ToString(),
                        GroupLevel = row.CellDetails.Values.FirstOrDefault()?.GroupLevel ?? 0
                    };

                    _dataRows.Add(dataRow);
                }
            }

            // Header rows fill the first rows of Values in package order, and data rows follow
            // them.
            RowCount = _headerRows.Count + _dataRows.Count;

            Values = new object[RowCount, ColCount];
            int rowI = 0;
            foreach (var header in _headerRows)
            {
                for (int colI = 0; colI < header.Count; colI++)
                {
                    Values[rowI, colI] = StachUtils.QuickGetCSharpValue(header[colI]);
                }
                rowI++;
            }

            foreach (var dataRow in _dataRows)
            {
                for (int colI = 0; colI < dataRow.Values.Count; colI++)
                {
                    Values[rowI, colI] = StachUtils.QuickGetCSharpValue(dataRow.Values[colI]);
                }
                rowI++;
            }


            ColumnIDs = Enumerable.Range(0, ColCount).Select(n => n.ToString()).ToArray();
            RowIDs = Enumerable.Range(0, RowCount).Select(n => n.ToString()).ToArray();

            // There is one empty label per column, and the same array is returned whatever flag
            // ColumnLabels receives.
            _columnLabels = Enumerable.Range(0, ColCount).Select(_ => "").ToArray();
        }

        private bool IsHidden(Protobuf.Stach.V2.Table.ColumnDefinition def)
        {
            return def.IsHidden;
        }

        private bool IsHeaderRow(Row row)
        {
            return row.RowType == Row.Types.RowType.Header;
        }

        public string[] ColumnLabels(bool useNameIfNoDescription)
        {
            return _columnLabels;
        }

        /// <summary>
        /// The id must parse as an integer column position. For example, "2" returns the third
        /// column down all RowCount rows, header rows included; a non-numeric id returns null.
        /// </summary>
        public object[] ColumnDataForId(string columnId)
        {
            int colIndex;
            if (!int.TryParse(columnId, out colIndex))
            {
                return null;
            }

            var result = new object[RowCount];
            for (int rowIndex = 0; rowIndex < RowCount; rowIndex++)
            {
                result[rowIndex] = Values[rowIndex, colIndex];
            }

            return result;
        }

        /// <summary>
        /// Returns a list of nulls, one for each requested id.
        /// </summary>
        public List<string> GetMetadataForRowsOrColumns(string[] rowOrColumnIds, MetadataFor layout)
        {
            return new string[rowOrColumnIds.Length].ToList();
        }

        private Protobuf.Stach.V2.RowOrganizedPackage.Types.Table _table;
    }
}
