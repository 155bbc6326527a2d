/*
 * Groups a chart data column with its index and a type string into one small value-type record.
 */
using BelreVo.TaskPane.FuelService.Models;

namespace BelreVo.TaskPane.Panes.Detail.ViewModels
{
    internal struct ColumnData
    {
        public int index;
        public string type;
        public ChartDataColumn column;

        public ColumnData(ChartDataColumn column, int index, string type)
        {
            this.column = column;
            this.index = index;
            this.type = type;
        }
    }
}
