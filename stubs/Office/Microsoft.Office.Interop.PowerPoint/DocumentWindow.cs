// Stands in for Office (PowerPoint): a presentation's window and its selection, and the class behind it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("1660E0A8-6740-48BA-AA2D-4D317EF61AFD")]
    public interface DocumentWindow
    {
        Selection Selection { get; }
        Presentation Presentation { get; }
    }

    public class DocumentWindowClass : DocumentWindow
    {
        private readonly PresentationClass _presentation;

        internal DocumentWindowClass(PresentationClass presentation)
        {
            _presentation = presentation;
            SelectionObject = new SelectionClass();
        }

        internal SelectionClass SelectionObject { get; }

        public Selection Selection => SelectionObject;
        public Presentation Presentation => _presentation;
    }
}
