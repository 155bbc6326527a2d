/*
 * Chart column types for user-entered data, split by axis. The base sets the ID and an empty
 * DataElements list; X and Y columns seed that list with a default header when built from an ID.
 * Each type writes itself into a ChartXmlEditor. Built from an existing ChartDataColumn, a column
 * takes that column's formula, type and DataElements and gets no default entry. Y columns add
 * their data element and then a series tying an optional X data ID to their own ID, and Y2 columns
 * also add a layer. Because the single-argument Y method calls the virtual two-argument one, a Y2
 * column adds its layer through either call.
 */
using System.Collections.ObjectModel;
using System.Linq;
using BelreVo.TaskPane.FuelService.Models;
using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Panes.Detail.ViewModels
{
    public abstract class UserDefinedDataColumn : ChartDataColumn
    {
        protected UserDefinedDataColumn(string columnID)
        {
            InitializeIDAndDataElements(columnID);
        }

        private void InitializeIDAndDataElements(string columnID)
        {
            ColumnID = columnID;
            DataElements = new ObservableCollection<string>();
        }

        /// <summary>
        /// Chains to the ID constructor, so InitializeIDAndDataElements runs twice. The empty list
        /// from the second run is then replaced by the source column's DataElements.
        /// </summary>
        protected UserDefinedDataColumn(ChartDataColumn column)
            : this(column.ColumnID)
        {
            InitializeMembersWithChartDataColumn(column);
        }

        protected void InitializeMembersWithChartDataColumn(ChartDataColumn column)
        {
            InitializeIDAndDataElements(column.ColumnID);
            ColumnFormula = column.ColumnFormula;
            ColumnType = column.ColumnType;
            DataElements = column.DataElements;
        }

        public virtual void CreateFdsChartElement(ChartXmlEditor editor)
        {
            editor.AddDataElement(ColumnID, DataElements.ToArray(), false);
        }
    }
    public class UserDefinedXDataColumn : UserDefinedDataColumn
    {
        public UserDefinedXDataColumn(string columnID)
            : base(columnID)
        {
            DataAxis = ChartDataAxis.X;
            DataElements.Add("Date");
        }

        public UserDefinedXDataColumn(ChartDataColumn column)
            : base(column)
        {
            DataAxis = ChartDataAxis.X;
        }

        /// <summary>
        /// X columns pass true where the base passes false as AddDataElement's third argument.
        /// </summary>
        public override void CreateFdsChartElement(ChartXmlEditor editor)
        {
            editor.AddDataElement(ColumnID, DataElements.ToArray(), true);
        }
    }
    public class UserDefinedYDataColumn : UserDefinedDataColumn
    {
        public UserDefinedYDataColumn(string columnID)
            : base(columnID)
        {
            DataAxis = ChartDataAxis.Y;
            DataElements.Add("Enter Header");
        }        
        
        public UserDefinedYDataColumn(ChartDataColumn column)
            : base(column)
        {
            DataAxis = ChartDataAxis.Y;
        }

        public override void CreateFdsChartElement(ChartXmlEditor editor)
        {
            CreateFdsChartElement(editor, null);
        }

        public virtual void CreateFdsChartElement(ChartXmlEditor editor, string xDataID)
        {
            base.CreateFdsChartElement(editor);
            var seriesData = new SeriesDataChildren {XAxisId = xDataID, YAxisId = ColumnID};
            editor.AddSeriesElement(ColumnFormula, seriesData);
        }

        /// <summary>
        /// An empty or null header falls back to the series ID the editor derives from ColumnID.
        /// Element 0 of DataElements is updated too, so the local header matches the chart.
        /// </summary>
        public virtual void EditSeriesHeader(ChartXmlEditor editor, string newHeader)
        {
            if (string.IsNullOrEmpty(newHeader))
            {
                newHeader = editor.GetSeriesIDFromDataID(ColumnID);
            }
            editor.EditSeriesHeader(ColumnID, newHeader);

            if (DataElements.Count > 0)
            {
                DataElements[0] = newHeader;
            }
        }
    }
    
    public class UserDefinedY2DataColumn : UserDefinedYDataColumn
    {
        public UserDefinedY2DataColumn(string columnID)
         : base(columnID)
        {
            
        }

        public UserDefinedY2DataColumn(ChartDataColumn column)
         : base(column)
        {
            
        }

        public override void CreateFdsChartElement(ChartXmlEditor editor, string xDataID)
        {
            base.CreateFdsChartElement(editor, xDataID);
            editor.AddLayer(ColumnID);
        }
    }
}
