/*
 * Records a "LEO" usage event tagged with the Excel application and the given action name, such as
 * the filter saver warning.
 */
using BelreVo.Utilities.Atlas;
using System.Collections.Generic;

namespace BelreVo.LEO.CoiHook.RefreshUtilities
{
    class RefreshLogs
    {
        public static void LogUsage(string actionName)
        {
            Dictionary<string, string> eventTags = new Dictionary<string, string>()
            {
                {"APP", "Microsoft Excel"},
                {"Action", actionName}
            };

            Log.Usage("LEO", eventTags);
        }
    }
}
