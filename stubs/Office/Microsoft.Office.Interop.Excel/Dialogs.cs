// Stands in for Office (Excel): the built-in dialogs. The stand-in shows none: each is cancelled.
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("D5B0B5AB-7C9F-4639-B089-47C729FD06BC")]
    public interface Dialogs
    {
        [IndexerName("_Default")]
        Dialog this[XlBuiltInDialog Index] { get; }
    }

    [ComImport, Guid("BE3D0E9B-56C5-4ECD-B0CA-B576BEE5B5C1")]
    public interface Dialog
    {
        /// <summary>Shows the dialog; False when the user cancels it.</summary>
        bool Show([Optional] object Arg1);
    }

    public class DialogsClass : Dialogs
    {
        [IndexerName("_Default")]
        public Dialog this[XlBuiltInDialog Index] => new DialogClass();
    }

    public class DialogClass : Dialog
    {
        public bool Show([Optional] object Arg1) => false;
    }
}
