// Stands in for Office (Outlook): a group of folders in the navigation pane.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    [ComImport, Guid("9F5360F0-A7D9-4713-9C02-A101AC2C677A")]
    public interface NavigationGroup
    {
        string Name { get; }
        int Position { get; }
        NavigationFolders NavigationFolders { get; }
    }
}
