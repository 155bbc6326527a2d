/*
 * A ShortcutMenuFunctionsDelegate that returns null for shortcuts and ignores launch requests.
 */
namespace BelreVo.Platform.Browser
{
    public class NullShortcutMenuFunctionsDelegate : ShortcutMenuFunctionsDelegate
    {
        public object[] GetShortcuts()
        {
            return null;
        }

        public void LaunchShortcutManager()
        {
        }
    }
}
