using BelreVo.Interop.ALVATECChart;
using BelreVo.Utilities.Office.PowerPoint;

namespace BelreVo.TaskPane.Lib.Excel
{
    /// <summary>
    /// A selected chart under the chart's other name (ALVATECChart), with the PowerPoint selection
    /// that holds it; AlvatecChartObject is the wrapper's FdsChartObject.
    /// </summary>
    public abstract class AlvatecChartSelectionWrapper : FdsChartSelectionWrapper
    {
        protected ActiveGraphSelection _activeGraphSelection;

        public ALVATECChart AlvatecChartObject
        {
            get { return FdsChartObject as ALVATECChart; }
            protected set { FdsChartObject = value; }
        }

        public abstract void ActivateAlvatecChart();

        public override void ActivateFdsChart()
        {
            ActivateAlvatecChart();
        }
    }
}
