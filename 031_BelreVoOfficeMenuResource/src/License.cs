/*
 * Turns a day offset from now into whole seconds since the Unix epoch in UTC; for example, 1.5
 * days adds 129600 seconds.
 */
using System;
using System.ComponentModel;
using System.Globalization;

namespace BelreVo.Office.MenuResource
{
    public class License
    {
        public static string ConvertToUnixTime(double daysAway)
        {
            // get the difference
            var diff = DateTime.UtcNow.AddDays(daysAway) - Constants.EpochTimeUtc;

            return diff.TotalSeconds.ToString("F0", CultureInfo.InvariantCulture);
        }

    }
}
