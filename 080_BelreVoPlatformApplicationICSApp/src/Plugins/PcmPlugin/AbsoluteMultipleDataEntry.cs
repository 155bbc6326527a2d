/*
 * Adds a total-return percentage to DataEntry, starting at the NA.Val marker until
 * AbsoluteMultipleData.Update sets it from a TOTAL_RETURN change point.
 */
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Application.Plugins.PcmPlugin
{
    public class AbsoluteMultipleDataEntry : DataEntry
    {
        public AbsoluteMultipleDataEntry() : base()
        {
            PercentReturn = (double)NA.Val;
        }

        public double PercentReturn
        {
            get;
            set;
        }
    }
}
