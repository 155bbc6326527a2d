// Stands in for Office (Word): the application, and the class that `new Application()` and
// CreateObject("Word.Application") make. The interface's first part is the copy in
// 033_BelreVoCOIWidgetsCoiHook (Name); this part adds what the callers use.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    public partial interface _Application
    {
        string Version { get; }
        bool Visible { get; set; }
        Documents Documents { get; }
        Document ActiveDocument { get; }
        void Quit([Optional] ref object SaveChanges, [Optional] ref object OriginalFormat, [Optional] ref object RouteDocument);
    }

    [ComImport, Guid("085C7E77-015C-4278-8E63-1B7B3B06AA98"), CoClass(typeof(ApplicationClass))]
    public interface Application : _Application
    {
    }

    [ProgId("Word.Application"), ComVisible(true), ClassInterface(ClassInterfaceType.None)]
    public class ApplicationClass : Application
    {
        private readonly DocumentsClass _documents;

        public ApplicationClass()
        {
            _documents = new DocumentsClass(this);
        }

        internal DocumentClass Active { get; set; }

        public string Name => "Microsoft Word";
        public string Version => "16.0";
        public bool Visible { get; set; }
        public Documents Documents => _documents;
        public Document ActiveDocument => Active ?? throw new COMException("No document is open.");

        /// <summary>Closes every document without saving.</summary>
        public void Quit([Optional] ref object SaveChanges, [Optional] ref object OriginalFormat, [Optional] ref object RouteDocument)
        {
            _documents.List.Clear();
            Active = null;
        }
    }
}
