/*
 * Wraps each Shortcut in a ShortcutWrapperImpl and returns them in input order as a new list.
 * Empty input gives an empty list.
 */
using System.Collections.Generic;
using BelreVo.Platform.ApplicationInterface;

namespace BelreVo.Platform.Browser
{
    public static class ShortcutFactory
    {
        public static IEnumerable<ShortcutWrapper> Create(IEnumerable<Shortcut> shortcuts)
        {
            var shortcutWrappers = new List<ShortcutWrapper>();

            foreach (var shortcut in shortcuts)
            {
                var shortcutWrapper = new ShortcutWrapperImpl(shortcut);
                shortcutWrappers.Add(shortcutWrapper);
            }

            return shortcutWrappers;
        }
    }
}
