/*
 * Handles Outlook event log entries that carry a specific instance id. It pulls out the "Disable
 * Reason" text that follows the add-in ProgID in the message and logs it as
 * "OutlookSidebarBlacklist" along with the generation time. Unlike the other processors, it does
 * not consult the duplicate cache. An entry with no reason text returns false, so it counts as not
 * handled.
 */
#region Using Directives

using System.Diagnostics;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Globalization;

using BelreVo.Utilities.Atlas;

#endregion

namespace ZalleVia
{
    public class OutlookBlacklistEventProcessor : EventLogProcessor
    {
        private const string OutlookSourceName = "Outlook";
        private const long BlacklistInstanceID = 2147483707L;
        private const string ProgIdKey = "progid";
        private const string DisableReasonKey = "disable reason";
        private static readonly object _usageWriteLock = new object();


        public override bool Process(EventLogEntry entry)
        {
            // A null entry is rejected here before any property is read.
            if (entry == null || entry.InstanceId != BlacklistInstanceID || entry.Source != OutlookSourceName)
            {
                return false;
            }

            var reason = FindDisableReason(entry.Message);
            if (string.IsNullOrEmpty(reason))
            {
                return false;
            }

            // Converting to UTC and using the "u" format with invariant culture gives a sortable
            // time that does not depend on the machine's culture.
            Dictionary<string, string> fields = new Dictionary<string, string> {
                { "reason", reason },
                { "timeGenerated", entry.TimeGenerated.ToUniversalTime().ToString("u", CultureInfo.InvariantCulture) }
            };

            WriteEventToUsageLog("OutlookSidebarBlacklist", fields);

            return true;
        }

        private string FindDisableReason(string message)
        {
            if (string.IsNullOrEmpty(message))
            {
                return null;
            }

            //ProgId: BelreVo.OfficeAddin.1 >> Disable Reason: Crash:AddInLoader.dll:1162a:-3212836863:3.29.1.33492
            string pattern = @"(?<=(ProgID: BelreVo\.OfficeAddin\.1[\s\S]+)Disable Reason: )[^\r\n]*";

            // The lookbehind requires "ProgID: BelreVo.OfficeAddin.1", at least one more character
            // and "Disable Reason: " before the match, which is the rest of that line. With no
            // match, Value is empty, which Process treats as no reason.
            return Regex.Match(message, pattern).Value;
        }
    }
}
