/*
 * Abstract base for a selected chart object. It reads the chart's XML and XML template by passing
 * a command name to ObjectAction. Activation, tab launching, formatting and refresh are left to
 * subclasses, which must set FdsChartObject before use.
 */
using Microsoft.Office.Interop.Excel;

using BelreVo.Interop.WelleDor;
using FDSChart = BelreVo.Interop.FDSChart.FDSChart;

using ActionFlags = BelreVo.Interop.WelleDor.ActionFlags;

namespace BelreVo.TaskPane.Lib.Excel
{
    public abstract class FdsChartSelectionWrapper
    {
        #region Properties

        public FDSChart FdsChartObject { get; protected set; }

        #endregion Properties

        #region Methods

        public string GetXmlString()
        {
            // A null result comes back as null, while any other non-string result makes the cast
            // throw.
            return (string)FdsChartObject.ObjectAction("", ActionFlags.actNone, "GetXMLString", "");
        }

        public string GetXmlTemplate()
        {
            return (string)FdsChartObject.ObjectAction("", ActionFlags.actNone, "GetXMLTemplate", "");
        }

        public abstract void ActivateFdsChart();
        public abstract void LaunchAnnotationTab();
        public abstract void LaunchEditTab();
        public abstract void LaunchFormatter();
        public abstract void RefreshChart();

        #endregion Methods
    }
}
