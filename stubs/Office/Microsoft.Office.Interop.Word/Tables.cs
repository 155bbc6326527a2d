// Stands in for Office (Word): a document's tables, and the class behind it.
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    [ComImport, Guid("92CB5CD3-AAFD-4D32-A627-D8DE97969B08")]
    public interface Tables : IEnumerable
    {
        int Count { get; }

        /// <summary>A table by its 1-based position in the document.</summary>
        [IndexerName("_Default")]
        Table this[int Index] { get; }

        /// <summary>A new table of empty cells at Range.</summary>
        Table Add(Range Range, int NumRows, int NumColumns, [Optional] ref object DefaultTableBehavior, [Optional] ref object AutoFitBehavior);
    }

    /// <summary>The tables in document order: by where each was put.</summary>
    public class TablesClass : Tables
    {
        private readonly List<TableClass> _tables;

        public TablesClass() : this(new List<TableClass>())
        {
        }

        internal TablesClass(List<TableClass> tables)
        {
            _tables = tables;
        }

        /// <summary>The tables put between two character positions.</summary>
        internal List<TableClass> Within(int start, int end) => _tables.FindAll(t => t.Position >= start && t.Position <= end);

        public int Count => _tables.Count;

        [IndexerName("_Default")]
        public Table this[int Index] => Index >= 1 && Index <= Count ? _tables[Index - 1] : throw new COMException("No table " + Index + ".");

        public Table Add(Range Range, int NumRows, int NumColumns, [Optional] ref object DefaultTableBehavior, [Optional] ref object AutoFitBehavior)
        {
            if (NumRows < 1 || NumColumns < 1)
                throw new COMException("A table has at least one row and one column.");
            var table = new TableClass((DocumentClass)Range.Document, Range.Start, NumRows, NumColumns, Range.Document.PageSetup.TextColumns.Width);
            int at = _tables.FindIndex(t => t.Position > table.Position);
            _tables.Insert(at < 0 ? _tables.Count : at, table);
            return table;
        }

        public IEnumerator GetEnumerator()
        {
            return _tables.ToArray().GetEnumerator();
        }
    }
}
