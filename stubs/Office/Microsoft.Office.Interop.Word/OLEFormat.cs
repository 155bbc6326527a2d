// Stands in for Office (Word): the OLE properties of an embedded object.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    [ComImport, Guid("8FF6C150-AD92-49CE-A1CC-92FECE2E616B")]
    public interface OLEFormat
    {
        /// <summary>The embedded object itself, such as a chart.</summary>
        dynamic Object { get; }

        string ProgID { get; }

        /// <summary>Opens the object for editing in place.</summary>
        void Activate();
    }
}
