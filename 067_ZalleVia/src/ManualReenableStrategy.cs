/*
 * Re-enable strategy for one Office app named at construction: it always re-enables by deleting
 * the disabled-items registry value, logs the action, and never marks the add-in ignored.
 */
using Microsoft.Win32;

namespace ZalleVia
{
    public class ManualReenableStrategy : IReenableStrategy
    {
        string[] _apps;

        public ManualReenableStrategy(string app)
        {
            _apps = new[] { app };
        }

        public string[] OfficeAppsToCheckForDisabledAddins()
        {
            return _apps;
        }

        public ReenabledEntry ReenableAddin(DisabledEntry entry, IRegKeyDeleter disabledItemsKey)
        {
            disabledItemsKey.DeleteValue();
            entry.WriteToUsageLog(ActionName.ManualReenableActionEnable);
            return new ReenabledEntry(entry, becameIgnored: false); 
        }
    }
}
