// Stands in for Office (OneNote): the application's windows; the stand-in has one, on the notebook,
// section and page marked as viewed.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.OneNote
{
    [ComImport, Guid("A7D9C1B4-3E62-4F0B-9A85-61C2D7E04B93")]
    public interface Windows
    {
        Window CurrentWindow { get; }
    }

    [ComImport, Guid("5F2B8E47-C0D1-4A96-B3E8-1D74A6C59F20")]
    public interface Window
    {
        ulong WindowHandle { get; }
        string CurrentNotebookId { get; }
        string CurrentSectionId { get; }
        string CurrentPageId { get; }
    }

    public class WindowsClass : Windows
    {
        internal WindowsClass(ApplicationClass application)
        {
        }

        public Window CurrentWindow => new WindowClass();
    }

    public class WindowClass : Window
    {
        /// <summary>The stand-in opens no window on screen: no handle.</summary>
        public ulong WindowHandle => 0;
        public string CurrentNotebookId => ApplicationClass.Viewed("Notebook");
        public string CurrentSectionId => ApplicationClass.Viewed("Section");
        public string CurrentPageId => ApplicationClass.Viewed("Page");
    }
}
