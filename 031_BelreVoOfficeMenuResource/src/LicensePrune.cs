/*
 * Asks for every element it handles to be changed rather than kept or pruned, supplying a Unix
 * timestamp some days from now as the new value. An empty value defaults to 30.007 days for
 * ExpireIn and 20 days for any other attribute. Otherwise the value parses invariantly, so "7"
 * yields now plus 604800 seconds.
 */
using System;
using System.ComponentModel;
using System.Globalization;

namespace BelreVo.Office.MenuResource
{
    public class LicensePrune : Prune
    {
        public override PruneResult PruneElement(PruneArgs args)
        {
            return PruneResult.Change;
        }
        public override string GetNewValue(PruneArgs args, Attribute attr, string value = null)
        {
            double daysAway;
            if (String.IsNullOrEmpty(value))
            {
                // Default value
                if (attr.Type == Attribute.AttrType.ExpireIn)
                {
                    daysAway = Double.Parse(Constants.DefaultExpireDays, CultureInfo.InvariantCulture);
                }
                else
                {
                    daysAway = Double.Parse(Constants.DefaultWarnDays, CultureInfo.InvariantCulture);
                }
            }
            else
            {
                daysAway = Double.Parse(value, CultureInfo.InvariantCulture);
            }

            return License.ConvertToUnixTime(daysAway);
        }
    }
}
