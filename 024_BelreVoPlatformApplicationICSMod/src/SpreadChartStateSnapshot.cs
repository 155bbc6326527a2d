/*
 * Records a spread chart's primary identifiers state when it is constructed and exposes it as an
 * IChartStateSnapshot.
 */
using System;
using BelreVo.Platform.Application.ICS.General;

namespace BelreVo.Platform.Application.ICS.Model
{
    public class SpreadChartStateSnapshot : IChartStateSnapshot
    {
        public SpreadChartStateSnapshot(ICS_SpreadChart chart)
        {
            // A null chart throws ArgumentNullException naming "chart" before anything is read.
            if (chart == null)
            {
                throw new ArgumentNullException("chart", "Requires chart.");
            }

            this.PrimaryIdentifiersState = chart.PrimaryIdentifiersState;
        }

        public IdentifiersState PrimaryIdentifiersState { get; private set; }
    }
}
