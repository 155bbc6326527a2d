// Stands in for Office (Outlook): a folder in a navigation group.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    [ComImport, Guid("ED3346CF-E2FC-4B9C-9C02-8DB25A31F5F4")]
    public interface NavigationFolder
    {
        string DisplayName { get; }
        int Position { get; }
        bool IsSelected { get; set; }
        MAPIFolder Folder { get; }
    }
}
