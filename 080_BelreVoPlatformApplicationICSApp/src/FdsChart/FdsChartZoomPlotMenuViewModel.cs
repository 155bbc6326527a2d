using System;
using System.ComponentModel.Composition;
using BelreVo.Platform.Application.ICS.Application.FdsMenus;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.FdsChart
{
    //has no ViewModel or View, which is why this is in the Chart-Section
    internal class FdsChartZoomPlotMenuViewModel : FdsPlotMenuViewModel
    {
        internal FdsChartZoomPlotMenuViewModel(ZoomPlotProxy plotProx, ChartProxy chartProx, IServiceProvider services)
            : base(plotProx, chartProx, services)
        {
            _plotProxy = plotProx;
        }

        /// <summary>
        /// Zoom plots never take drag-and-drop menus, so nothing is appended. Returning true is the
        /// result for both overloads.
        /// </summary>
        public override Boolean AppendIntoGenerator(MenuGenerator generator, SeriesProxy seriesProxy)
        {
            //can never have a zoom plot drag and dropped... so do nothing. 
            return true;
        }

        public override Boolean AppendIntoGenerator(MenuGenerator generator, String seriesName)
        {
            return true;
        }

        readonly ZoomPlotProxy _plotProxy;
    }
}
