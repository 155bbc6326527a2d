using System.Collections.Generic;

namespace BelreVo.Platform.Browser
{
    /// <summary>
    /// A shortcut entry with a name, key text and child entries, forming a tree.
    /// </summary>
    public interface ShortcutWrapper
    {
        string Name { get; }
        string Shortcut { get; }
        IEnumerable<ShortcutWrapper> Children { get; }
    }

    /// <summary>
    /// Exposes the loaded shortcuts and opens the window for managing them.
    /// </summary>
    public interface ShortcutMenuWrapper
    {
        /// <summary>
        /// The shortcuts that were loaded from the delegate
        /// </summary>
        IEnumerable<ShortcutWrapper> Shortcuts { get; }

        /// <summary>
        /// To manage the shortcuts, call this to launch the window
        /// </summary>
        void ManageShortcuts();
    }
}
