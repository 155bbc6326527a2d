/*
 * Period manager for a single series. By default it follows the chart's frequency, starts at the
 * chart start date and ends today.
 */
using System;
using BelreVo.Platform.Application.ICS.General;

namespace BelreVo.Platform.Application.ICS.Model.Perquency
{
    public class SeriesPeriodManager : PeriodManager
    {
        public SeriesPeriodManager( IServiceProvider services, ICS_Chart chart )
            : base( chart, FrequencySetting.ChartFrequency, 
            new ContextRelativeDate( ContextRelativeDateEnum.ChartStartDate ),
            new ContextRelativeDate( ContextRelativeDateEnum.Today ),
            services )
        {
        }

        /// <summary>
        /// An invalid series frequency is corrected back toward following the chart's frequency.
        /// </summary>
        protected override FrequencySetting FailbackFrequency
        {
            get { return FrequencySetting.ChartFrequency; }
        }
    }
}
