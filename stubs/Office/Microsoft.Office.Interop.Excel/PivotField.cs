// Stands in for Office (Excel): a field of a pivot table. The stand-in makes no pivot tables, so nothing implements it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("5018D418-7216-4100-9CE9-8FEDB6B5413B")]
    public interface PivotField
    {
        string Name { get; }
        XlConsolidationFunction Function { get; }
    }
}
