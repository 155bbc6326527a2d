/*
 * Reads a dynamic Excel chart's title into a ChartTitleInfo, first storing the chart area's top,
 * left, width and height in Position. Text is read only when the chart has a title, and layout,
 * position and font only when full is true.
 */
namespace BelreVo.Utilities.Office.OiRemote.Excel.Models {
    public partial class ChartInfo : IWorkbookObject {

        #region ChartInfo

        private ChartTitleInfo TitleInfo(dynamic chart, bool full = true) {
            ChartStyleReader.TryRead(() => new ShapePosition {
                Top = chart.ChartArea.Top,
                Left = chart.ChartArea.Left,
                Width = chart.ChartArea.Width,
                Height = chart.ChartArea.Height,
            }, v => Position = v);

            bool isExcel = false;
            WithChart((object)chart, Mode.Attributes, v => isExcel = v);
            return WithChart((object)chart, () => {
                var title = new ChartTitleInfo {
                    HasTitle = chart.HasTitle,
                };

                if (chart.HasTitle) {
                    title.Text = chart.ChartTitle.Text;
                    // With full false, only HasTitle and Text are set and the other title fields
                    // keep their defaults.
                    if (full) {
                        ChartStyleReader.TryRead(() => chart.ChartTitle.IncludeInLayout, v => title.IncludeInLayout = v);
                        // The dynamic position value is cast to the interop enum so it can be
                        // assigned to title.Position.
                        ChartStyleReader.TryRead(() => (Microsoft.Office.Interop.Excel.XlChartElementPosition)chart.ChartTitle.Position, v => title.Position = v);
                        title.Font = ChartStyleReader.ReadFont(chart.ChartTitle.Font);
                    }
                }

                return title;
            });
        }
        #endregion
    }
}
