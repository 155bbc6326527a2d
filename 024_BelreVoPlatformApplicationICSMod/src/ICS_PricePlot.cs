/*
 * Sets up a price plot. When the caller passes no children, the plot builds its own series from
 * the chart's price series, sends that series' property changes to OnSeriesEvent, places it on an
 * axis group and adds it as a child. When children are given, only the base constructor handles
 * them. The plot also reports that drawing tools may be placed on it.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Interfaces;
using BelreVo.Platform.Application.ICS.Model.Axis;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using log4net;

namespace BelreVo.Platform.Application.ICS.Model
{
    public class ICS_PricePlot : ICS_Plot
    {
        public ICS_PricePlot(
            ICS_State state,
            string plotName,
            IList<string> attrs,
            IEnumerable<ICS_Series> children,
            string label,
            IXAxis xAxis)
            : base(state, plotName, attrs, children, label, xAxis)
        {
            _type = "Price Plot";

            // Only a null list triggers the default series; an empty list counts as supplied
            // children, so no series is created for it.
            if (children == null)
            {
                var ps = _state.GetSeriesCollection().getPriceSeries();
                const string initValue = "";
                var priceRVS = ICS_Factories.CreateSeriesObject(
                    _state,
                    ps,
                    "",
                    new List<string>(),
                    null,
                    initValue,
                    true, null, xAxis: XAxis);

                priceRVS.PropertyChanged += OnSeriesEvent;
                
                var axisGroup = ps.AxisGroup;
                var axisPlacement = GetAxisPlacement(axisGroup, priceRVS);

                if (String.IsNullOrEmpty(axisPlacement))
                {
                    priceRVS.SetAxis(1); //defaults to 1, which is axis group 1
                }
                else
                {
                    int axisGroupNum;
                    // A placement that is not a number leaves axisGroupNum at 0, and that 0 is
                    // passed to SetAxis as is.
                    int.TryParse(axisPlacement, out axisGroupNum);
                    priceRVS.SetAxis(axisGroupNum);
                }

                AddChild(priceRVS);
            }
        }

        public override bool SupportsDrawingTools()
        {
            return true;
        }
    }
}
