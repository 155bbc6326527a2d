// Stands in for Office (Excel): a pivot table. The stand-in makes none, so nothing implements it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("5F20BC83-F98F-47D5-B19D-BB0BA8874ED7")]
    public interface PivotTable
    {
        string Name { get; }
        Range TableRange2 { get; }

        /// <summary>The source: an address, or the ranges of a consolidation.</summary>
        dynamic SourceData { get; }

        /// <summary>The fields on the rows, columns and values (PivotFields).</summary>
        dynamic RowFields { get; }
        dynamic ColumnFields { get; }
        dynamic DataFields { get; }
    }
}
