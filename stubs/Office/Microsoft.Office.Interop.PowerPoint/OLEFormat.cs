// Stands in for Office (PowerPoint): the OLE properties of an embedded object.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("6D0A1B53-8E27-4F49-A2C6-31E9B7D05F18")]
    public interface OLEFormat
    {
        /// <summary>The embedded object itself, such as a chart.</summary>
        dynamic Object { get; }

        string ProgID { get; }

        /// <summary>Opens the object for editing in place.</summary>
        void Activate();
    }
}
