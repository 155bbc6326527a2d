// Stands in for Office (Outlook): a module of the navigation pane (mail, calendar, ...).
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    [ComImport, Guid("D2E9CD2E-EFF9-43FA-B62B-8A27854F08CE")]
    public interface NavigationModule
    {
        OlNavigationModuleType NavigationModuleType { get; }
    }
}
