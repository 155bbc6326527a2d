/*
 * Exposes a Shortcut's Caption as Name and its IconText as Shortcut. Children wraps the nested
 * shortcuts again on each read, so the whole tree can be walked recursively.
 */
using System.Collections.Generic;
using BelreVo.Platform.ApplicationInterface;

namespace BelreVo.Platform.Browser
{
    public class ShortcutWrapperImpl : ShortcutWrapper
    {
        private readonly Shortcut shortcut;

        public ShortcutWrapperImpl(Shortcut shortcut)
        {
            this.shortcut = shortcut;
        }

        public string Name
        {
            get { return this.shortcut.Caption; }
        }

        public string Shortcut
        {
            get { return this.shortcut.IconText; }
        }

        public IEnumerable<ShortcutWrapper> Children
        {
            get { return ShortcutFactory.Create(this.shortcut.Children); }
        }
    }
}
