/*
 * Turns the application's shortcut tree into a JavaScript-ready array and forwards manager
 * launches to the menu wrapper.
 */
using System.Linq;
using BelreVo.Platform.Browser.JavascriptRegistration;

namespace BelreVo.Platform.Browser
{
    public class ShortcutMenuFunctionsDelegateImpl : ShortcutMenuFunctionsDelegate
    {
        private ShortcutMenuWrapper shortcutMenu;

        public ShortcutMenuFunctionsDelegateImpl(ShortcutMenuWrapper shortcutMenu)
        {
            this.shortcutMenu = shortcutMenu;
        }
        
        public object[] GetShortcuts()
        {
            // Shortcuts builds fresh wrappers on each read, so every call reflects the
            // application's current shortcuts.
            object[] shortCuts = this.shortcutMenu.Shortcuts.ToArray();

            return JavaScriptObjectBuilder.FromArray(shortCuts);
        }

        public void LaunchShortcutManager()
        {
            this.shortcutMenu.ManageShortcuts();
        }
    }
}
