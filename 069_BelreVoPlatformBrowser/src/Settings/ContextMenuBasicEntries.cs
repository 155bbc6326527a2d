using BelreVo.ContextMenuModel;
using Clipboard = System.Windows.Clipboard;

namespace BelreVo.Platform.Browser.Settings
{
    public partial class ContextMenuHandler
    {
        /// <summary>
        /// The entries of a menu opened away from an editable element: the address of a link or
        /// image under it, navigation as far as the browser can go, reload, print and zoom, and the
        /// developer tools when the window shows them.
        /// </summary>
        private void AddBasicMenuEntries(Menu menu, MenuContext context)
        {
            if (!string.IsNullOrEmpty(context.LinkUrl))
            {
                AppendMenuElement(menu, "Copy Link Address", () => Clipboard.SetText(context.LinkUrl), enabled: true);
            }
            if (!string.IsNullOrEmpty(context.ImageUrl))
            {
                AppendMenuElement(menu, "Copy Image Address", () => Clipboard.SetText(context.ImageUrl), enabled: true);
            }
            if (!string.IsNullOrEmpty(context.LinkUrl) || !string.IsNullOrEmpty(context.ImageUrl))
            {
                menu.AddSeparator();
            }

            AppendMenuElement(menu, "Back", browserWindow.GoBack, CanGoBack);
            AppendMenuElement(menu, "Forward", browserWindow.GoForward, CanGoForward);
            AppendMenuElement(menu, "Reload", browserWindow.Reload, enabled: true);

            menu.AddSeparator();
            AppendMenuElement(menu, "Print", browserWindow.Print, enabled: true);
            AddZoomMenuEntries(menu);

            if (shouldShowDevOptions)
            {
                menu.AddSeparator();
                AppendMenuElement(menu, "View Source", browserWindow.ViewSource, enabled: true);
                AppendMenuElement(menu, "Inspect", browserWindow.LaunchInspector, enabled: true);
            }
        }
    }
}
