// Stands in for Office (Excel): an embedded or linked object on a sheet. The stand-in embeds none.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("DD510A4B-E5BA-4327-A04F-8705DBEA6C4C")]
    public interface OLEObject
    {
        string Name { get; set; }

        /// <summary>The embedded object itself.</summary>
        dynamic Object { get; }

        dynamic Parent { get; }
        ShapeRange ShapeRange { get; }
        string progID { get; }

        /// <summary>Opens the object for editing in place.</summary>
        object Activate();

        /// <summary>The object's 1-based position among the sheet's objects.</summary>
        int Index { get; }

        /// <summary>Linked or embedded (an XlOLEType).</summary>
        dynamic OLEType { get; }

        double Top { get; set; }
        double Left { get; set; }
        double Width { get; set; }
        double Height { get; set; }
    }
}
