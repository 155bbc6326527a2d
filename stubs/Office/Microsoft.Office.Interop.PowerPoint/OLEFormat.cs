// Stands in for Office (PowerPoint): the OLE properties of an embedded object, and the class behind them.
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

    /// <summary>
    /// An object embedded from a file: its class (the one named, else the one Office gives the file's type) and the
    /// file's contents, which the object keeps once the file is gone. The stand-in runs no OLE server to open it.
    /// </summary>
    public class OLEFormatClass : OLEFormat
    {
        internal OLEFormatClass(string className, string fileName)
        {
            if (!System.IO.File.Exists(fileName))
                throw new COMException("The file " + fileName + " can't be found.");
            string type = System.IO.Path.GetExtension(fileName).ToLowerInvariant();
            ProgID = !string.IsNullOrEmpty(className) ? className : type == ".xlsx" ? "Excel.Sheet.12" : type == ".xls" ? "Excel.Sheet.8" : "Package";
            Contents = System.IO.File.ReadAllBytes(fileName);
        }

        public string ProgID { get; }
        internal byte[] Contents { get; }
        public dynamic Object => throw new COMException("The stand-in runs no OLE server: the object can't be opened.");
        public void Activate() => throw new COMException("The stand-in runs no OLE server: the object can't be opened.");
    }
}
