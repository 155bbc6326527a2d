/*
 * Builds a sparse grid of text cells, keyed by row and column, and renders it as comma-separated
 * text. Rows are kept in a sorted dictionary of CSVRow objects, and each row is a sorted
 * dictionary of cells, so cells can be written in any order and ToString still emits them by
 * ascending index. Missing rows and cells read back as empty strings. ToString fills the gaps from
 * index zero up to the highest key written.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Globalization;
using System.Linq;
using System.Text;

namespace BelreVo.Platform.Application.ICS.Core
{
    public class CSVWriter
    {
        private readonly SortedDictionary<int, CSVRow> _rows = new SortedDictionary<int, CSVRow>();

        private const string Deliminitor = ",";

        /// <summary>
        /// Escapes one cell for output. ToString calls it for every cell it emits, including empty
        /// gap cells, which pass through unchanged.
        /// </summary>
        private static string CleanseString(string entry)
        {
            // Cells are quoted only if they contain a comma, a quote or a line break, and inner quotes are
            // doubled. For example, a"b becomes "a""b".
            if (entry.IndexOf(Deliminitor, StringComparison.Ordinal) == -1 && entry.IndexOf("\"", StringComparison.Ordinal) == -1
                && entry.IndexOfAny(new[] { '\r', '\n' }) == -1)
                return entry;

            // Line breaks inside a quoted cell are kept as they are.
            return string.Format(CultureInfo.InvariantCulture, "\"{0}\"", entry.Replace("\"", "\"\""));
        }
        
        public string this[int row, int col]
        {
            get
            {
                CSVRow rowValues;
                if (!_rows.TryGetValue(row, out rowValues))
                    return string.Empty;

                return rowValues[col];
            }
            set
            {
                // Rows are created on first write, so a single cell is enough to make a row count
                // toward ToString and LastRowWrittenTo.
                if (!_rows.ContainsKey(row))
                    _rows[row] = new CSVRow();

                _rows[row][col] = value;
            }
        }

        public bool TryAddEntry(int row, int col, string entry)
        {
            // A cell counts as free when it is missing or holds an empty string, so an empty entry
            // can be overwritten here, while any non-empty entry blocks the add.
            if (_rows.ContainsKey(row) && !string.IsNullOrEmpty(_rows[row][col]))
                return false;

            this[row, col] = entry;

            return true;
        }

        public void RemoveEntry(int row, int col)
        {
            if (!_rows.ContainsKey(row))
                return;

            // Removing the last cell of a row leaves an empty row in place, and that row still
            // counts toward LastRowWrittenTo; RemoveRow drops it.
            _rows[row].Remove(col);
        }

        public void RemoveRow(int row)
        { 
            _rows.Remove(row);
        }

        public override string ToString()
        {
            Contract.Ensures(Contract.Result<string>() != null);

            var retValue = new StringBuilder();

            // The loop starts at zero, so rows with negative keys are never emitted. Example:
            // cells (0,0)="a", (0,2)="b" and (2,0)="c" give "a,,b", then an empty line for the
            // missing row 1, then "c".
            var maxRow = _rows.Any() ? _rows.Last().Key + 1 : 0;
            
            for (var i = 0; i < maxRow; i++)
            {
                CSVRow rowValues;
                if (_rows.TryGetValue(i, out rowValues))
                {
                    var maxColumns = rowValues.ColumnLength;
                    
                    for (var j = 0; j < maxColumns; j++)
                    {
                        retValue.Append(CleanseString(_rows[i][j]));

                        if (j + 1 < maxColumns)
                            retValue.Append(Deliminitor);
                    }
                }
                // Every row, present or not, ends with a line break, which keeps row numbers
                // aligned with output lines.
                retValue.AppendLine();
            }

            // Trim removes the final line break, but it also strips leading and trailing
            // whitespace from the first and last cells. When the leading rows are missing, it
            // drops their blank lines too.
            var final = retValue.ToString().Trim();

            return final;
        }

        public int LastRowWrittenTo
        {
            get
            {
                // Returns the highest row key, so an empty writer and a writer whose highest row
                // is 0 both give 0.
                if (!_rows.Any())
                    return 0;

                return _rows.Last().Key;
            }
        }

        private class CSVRow : IEnumerable<KeyValuePair<int, string>>
        {
            private readonly SortedDictionary<int, string> _entries = new SortedDictionary<int, string>();

            public string this[int i]
            {
                get
                {
                    string retValue;
                    if (!_entries.TryGetValue(i, out retValue))
                        return string.Empty;

                    return retValue;
                }
                set { _entries[i] = value; }
            }

            public int ColumnLength
            {
                // Width is the highest column key plus one. For example, keys 1 and 4 give 5, so
                // ToString emits columns 0 to 4 with empty text in the gaps; negative keys are
                // never emitted.
                get { return _entries.Any() ? _entries.Last().Key + 1 : 0; }
            }

            public void Remove(int i)
            {
                _entries.Remove(i);
            }

            public IEnumerator<KeyValuePair<int, string>> GetEnumerator()
            {
                Contract.Ensures(Contract.Result<IEnumerator<KeyValuePair<int, string>>>() != null);

                var enumerator = (IEnumerator<KeyValuePair<int, string>>) _entries.GetEnumerator();

                return enumerator;
            }

            IEnumerator IEnumerable.GetEnumerator()
            {
                Contract.Ensures(Contract.Result<IEnumerator>() != null);

                var enumerator = GetEnumerator();

                return enumerator;
            }
        }

    }

}
