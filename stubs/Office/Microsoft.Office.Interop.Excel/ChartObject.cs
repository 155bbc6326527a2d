// Stands in for Office (Excel): a chart embedded on a sheet. The stand-in makes no charts, so nothing implements it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("F5B48BF9-F2CC-488B-B459-56E4BA7C128C")]
    public interface ChartObject
    {
        string Name { get; set; }
        int Index { get; }
        Chart Chart { get; }
        ShapeRange ShapeRange { get; }

        /// <summary>Size in points on the sheet.</summary>
        double Width { get; set; }
        double Height { get; set; }
        object Delete();
        void Activate();
    }
}
