/*
 * Chooses which Office apps are scanned for disabled add-ins and handles each disabled entry.
 * Entries that HistoryManager says to ignore are usage-logged once per process. Every other entry
 * has its disabled-items registry value deleted, is logged as re-enabled and is recorded in
 * history.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Utilities.Atlas;

namespace ZalleVia
{
    public class DefaultReenableStrategy : IReenableStrategy
    {
        private static string[] AllAppNames = new[] { Constants.OfficeProductName.Excel, Constants.OfficeProductName.PowerPoint,
            Constants.OfficeProductName.Word, Constants.OfficeProductName.Outlook, Constants.OfficeProductName.OneNote};

        public DefaultReenableStrategy(string skipOfficeProducts = "")
        {
            try
            {
                // Trims each comma-separated name and removes matches ignoring case; "word,
                // Outlook" leaves Excel, PowerPoint and OneNote. The default "" yields one empty
                // name, which removes nothing. An error is logged and leaves _officeApps null.
                var skipApps = Array.ConvertAll(skipOfficeProducts.Split(','), p => p.Trim());
                _officeApps = AllAppNames.Except(skipApps, StringComparer.OrdinalIgnoreCase).ToArray();
            }
            catch (Exception err)
            {
                Log.Error(err);
            }
        }
        private readonly string[] _officeApps;

        public string[] OfficeAppsToCheckForDisabledAddins()
        {
            return _officeApps;
        }

        /// <summary>
        /// Returns null for ignored entries. Otherwise the steps run in order: delete the value,
        /// log, add to history, and only then call ShouldIgnore again, so the returned state
        /// already counts this re-enable.
        /// </summary>
        public ReenabledEntry ReenableAddin(DisabledEntry entry, IRegKeyDeleter disabledItemsKey)
        {
            if (HistoryManager.ShouldIgnore(entry))
            {
                if (!HaveAlreadyLoggedIgnore(entry))
                {
                    entry.WriteToUsageLog(ActionName.ReenableActionIgnore);
                }
            }
            else
            {
                disabledItemsKey.DeleteValue();
                entry.WriteToUsageLog(ActionName.ReenableActionEnable);
                HistoryManager.AddDisabledEntry(entry);
                var ignoreState = HistoryManager.ShouldIgnore(entry);
                return new ReenabledEntry(entry, ignoreState);
            }
            return null;
        }

        private static readonly HashSet<string> IgnoredAddins = new HashSet<string>();

        /// <summary>
        /// Keys on entry.ToString() in a static set shared by all instances until
        /// ClearIgnoredAddins; the first call for a key records it and returns false.
        /// </summary>
        private bool HaveAlreadyLoggedIgnore(DisabledEntry entry)
        {
            var toString = entry.ToString();
            if (IgnoredAddins.Contains(toString))
            {
                return true;
            }
            IgnoredAddins.Add(toString);
            return false;
        }

        internal static void ClearIgnoredAddins() => IgnoredAddins.Clear();
    }
}
