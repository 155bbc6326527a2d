/*
 * Adapts ComponentApplication to ShortcutMenuWrapper. The Shortcuts getter re-wraps app.Shortcuts
 * on each read rather than caching the list.
 */
using System.Collections.Generic;
using BelreVo.Platform.ApplicationInterface;

namespace BelreVo.Platform.Browser
{
    public class ShortcutMenuWrapperImpl : ShortcutMenuWrapper
    {
        private readonly ComponentApplication app;

        public ShortcutMenuWrapperImpl(ComponentApplication app)
        {
            this.app = app;
        }

        public IEnumerable<ShortcutWrapper> Shortcuts
        {
            get { return ShortcutFactory.Create(this.app.Shortcuts); }
        }

        public void ManageShortcuts()
        {
            this.app.ManageShortcuts();
        }
    }
}
