using System.Collections.Generic;

namespace BelreVo.Platform.ApplicationInterface
{
    /// <summary>
    /// One entry of the host's shortcut tree: a component, a category or a tab, with its children.
    /// </summary>
    public class Shortcut
    {
        public Shortcut(string caption, ShortcutType type, string iconText, string componentName, IEnumerable<Shortcut> children)
        {
            Caption = caption;
            Type = type;
            IconText = iconText;
            ComponentName = componentName;
            Children = children;
        }

        public string Caption { get; private set; }

        public ShortcutType Type { get; private set; }

        public string IconText { get; private set; }

        public string ComponentName { get; private set; }

        public IEnumerable<Shortcut> Children { get; private set; }
    }
}
