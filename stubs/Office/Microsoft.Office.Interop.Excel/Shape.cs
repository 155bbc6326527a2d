// Stands in for Office (Excel): a drawing object on a sheet. The stand-in draws none.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("A3E6816B-B36F-4FED-ADEA-DC2883DD607B")]
    public interface Shape
    {
        int ID { get; }
        int ZOrderPosition { get; }
        string Name { get; set; }
        Microsoft.Office.Core.MsoShapeType Type { get; }

        /// <summary>The shapes of a group.</summary>
        dynamic GroupItems { get; }
    }
}
