// Stands in for Office (Excel): a table on a sheet. The stand-in makes none, so nothing implements it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("3FE8F6CC-0E4F-40FF-A64A-D9D2EBC3FB29")]
    public interface ListObject
    {
        string Name { get; }
        Range Range { get; }
        dynamic TableStyle { get; }
        ListColumns ListColumns { get; }

        /// <summary>Turns the table back into plain cells.</summary>
        void Unlist();
    }
}
