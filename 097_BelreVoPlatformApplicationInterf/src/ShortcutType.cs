/*
 * Three kinds of shortcut: component, category or tab.
 */
namespace BelreVo.Platform.ApplicationInterface
{
    public enum ShortcutType
    {
        Component,
        Category,
        Tab
    }
}
