/*
 * Records usage events under action ids with the "Pitchly" prefix through the shared Logger.
 * Export events attach two boolean properties as string values, while placeholder selection passes
 * no properties.
 */
using System.Collections.Generic;
using EvtaTra.Utilities;
using DMUtilities.Models;

namespace BelreVo.Office.Productivity.Core.Logging
{
    public static class PitchlyLog
    {
        private const string PitchlyActionIdPrefix = "Pitchly";

        public static void LogExportUsage(ExportUsageData exportUsageData)
        {
            var actionId = new ActionId(PitchlyActionIdPrefix, "Export");
            // A null exportUsageData throws here, before anything is logged.
            Logger.LogActionIdAsUsage(actionId, exportUsageData.ToEventProps());
        }

        public static void LogSelectPlaceholderUsage()
        {
            var actionId = new ActionId(PitchlyActionIdPrefix, "SelectPlaceholder");
            Logger.LogActionIdAsUsage(actionId, null);
        }

        public class ExportUsageData
        {
            public bool AreExportedElementsGrouped { get; }
            public bool IsAutoExpandOn { get; }

            public ExportUsageData(bool areExportedElementsGrouped, bool isAutoExpandOn)
            {
                AreExportedElementsGrouped = areExportedElementsGrouped;
                IsAutoExpandOn = isAutoExpandOn;
            }

            public Dictionary<string, string> ToEventProps()
            {
                // Values come from bool.ToString, so they read "True" or "False"; for example,
                // grouped export with auto-expand off gives AreExportedElementsGrouped "True" and
                // IsAutoExpandOn "False".
                return new Dictionary<string, string>
                {
                    { "AreExportedElementsGrouped", AreExportedElementsGrouped.ToString() },
                    { "IsAutoExpandOn", IsAutoExpandOn.ToString() },
                };
            }
        }
    }
}
