/*
 * Defines the event delegate and contract for a chart wrapper placed into a WindowsFormsHost,
 * which exchanges chart state as XML, runs actions returning strings and deletes series by name.
 */
using System;
using BelreVo.Interop.ZendeNia;
using BelreVo.Utilities.Atlas;
using System.Windows.Forms;
using System.Windows.Forms.Integration;

namespace BelreVo.Fuel.Jag
{
    public delegate void ChartHandler(object sender, ChartObjectEventArgs e);

    public interface IFDSChartWrapper
    {
        void SetChartToHost(WindowsFormsHost control);
        event ChartHandler ChartEvent;
        string ExecuteAction(object[] arguments);
        void Refresh();
        string GetXml();
        void SetXml(string xml);
        bool DeleteSeries(string seriesName);
        void ClearAll();
    }
}
