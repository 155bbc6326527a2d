/*
 * Reports worksheets whose filters could not be fully unhidden. It logs a warning naming the
 * active workbook, records a usage event and adds one comma-separated warning to the progress
 * meter.
 */
using BelreVo.LEO.CoiHook.Properties;
using BelreVo.Utilities.Atlas;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.LEO.CoiHook.RefreshUtilities
{
    class ProgressMeterWarnings
    {
        public static void ShowFilterSaverWarning(HashSet<string> worksheetNamesWithFilterErrors, LeoExcelApp excel, LeoProgressMeter progMeter)
        {
            try
            {
                // A null or empty set writes neither a log entry nor telemetry.
                if (worksheetNamesWithFilterErrors == null || worksheetNamesWithFilterErrors.Count == 0)
                {
                    return;
                }

                Log.Warn("Filter Saver unable to unhide all Data in " + excel.ActiveWorkbook.FullName);

                RefreshLogs.LogUsage(TelemetryEventTypes.FilterSaverWarning);

                // Without a meter the warning is still logged and counted. Any exception is only
                // logged, so the caller carries on.
                progMeter?.AddWarning(Resources.FilterSaverWarning + string.Join(", ", worksheetNamesWithFilterErrors));
            }
            catch (Exception e)
            {
                Log.Warn("Unable to show filter saver warnings", e);
            }
        }
    }
}
