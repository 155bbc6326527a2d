using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.General;

namespace BelreVo.Platform.Application.ICS.Model.Perquency
{
    public static class FrequencyUtils
    {
        /// <remarks>
        /// <para>"Calendarized" doesn't actually mean aligned to the calendar, it means the metric supports definition
        /// in terms of days/months/years.</para>
        /// </remarks>
        /// <returns>
        /// <para>True iff series of this frequency can have calendarized daily or monthly annotations.</para>
        /// </returns>
        public static bool SupportsAnnotations( this FrequencySetting frequency )
        {
            Contract.Requires(null != frequency);
            // Annotations are supported for every unit whose type is not Intraday.
            return frequency.FreqUnit.SupportsAnnotations();
        }

        /// <remarks>
        /// <para>"Calendarized" doesn't actually mean aligned to the calendar, it means the metric supports definition
        /// in terms of days/months/years.</para>
        /// </remarks>
        /// <returns>
        /// <para>True iff series of this frequency can have calendarized daily or monthly annotations.</para>
        /// </returns>
        public static bool SupportsAnnotations( this FrequencyUnit frequency )
        {
            Contract.Requires(null != frequency);
            return FrequencyType.Intraday != frequency.Type;
        }
    }
}
