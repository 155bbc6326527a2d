using Microsoft.Office.Interop.Excel;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Model class representing a pivot table in an Excel workbook.
    /// </summary>
    public class WorkbookPivotTable : IWorkbookObject
    {
        /// <summary>
        /// Workbook Object type
        /// </summary>
        [JsonProperty("type")]
        public string Type => "PivotTable";

        /// <summary>
        /// Gets or sets the name of the sheet this pivot table exists within
        /// </summary>
        [JsonProperty("sheetName")]
        public string SheetName { get; set; }

        /// <summary>
        /// Gets or sets the name of this pivot table
        /// </summary>
        [JsonProperty("name")]
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets the data source for this pivot table
        /// </summary>
        [JsonProperty("source")]
        public dynamic Source { get; set; }

        /// <summary>
        /// Gets or sets the address of the range of this pivot table
        /// </summary>
        [JsonProperty("range")]
        public string Range { get; set; }

        /// <summary>
        /// Gets or sets the names of the row fields of this pivot table
        /// </summary>
        [JsonProperty("rows")]
        public List<string> Rows { get; set; }

        /// <summary>
        /// Gets or sets the names of the column fields of this pivot table
        /// </summary>
        [JsonProperty("columns")]
        public List<string> Columns { get; set; }

        /// <summary>
        /// Gets or sets the value fields of this pivot table
        /// </summary>
        [JsonProperty("values")]
        public List<PivotValueField> Values { get; set; }

        /// <summary>
        /// Initializes a new instance of WorkbookPivotTable
        /// </summary>
        /// <param name="pivotTable">The COM Object to convert</param>
        /// <param name="sheetName">The name of the sheet that this PivotTable is placed upon</param>
        public WorkbookPivotTable(PivotTable pivotTable, string sheetName)
        {
            // SheetName is taken from the caller rather than read from the pivot table, so it
            // holds whatever name the caller passes in.
            this.SheetName = sheetName;
            this.Name = pivotTable.Name;
            // TableRange2 covers the whole pivot table including its page fields. The address is
            // requested in A1 style so the web host receives text such as "$A$3:$D$20" rather than
            // R1C1.
            this.Range = pivotTable.TableRange2.Address[System.Type.Missing, System.Type.Missing, XlReferenceStyle.xlA1, System.Type.Missing, System.Type.Missing];
            this.Rows = GetRowFieldsFromPivotTable(pivotTable);
            this.Columns = GetColumnFieldsFromPivotTable(pivotTable);
            this.Values = GetPivotValuesFromPivotTable(pivotTable);

            // Source is read last and inside its own try block, so a failing SourceData read only
            // leaves Source null. Name, range, rows, columns and values are already filled in by
            // then and the object is still built.
            try
            {
                var sourceData = pivotTable.SourceData;
                // SourceData is a string for a single-range source. It is a two-dimensional array
                // for a multiple-consolidation source, and is stringified in any other case.
                if (sourceData is string)
                {
                    this.Source = sourceData;
                }
                else if (sourceData is object[,])
                {
                    // The 1-based COM array becomes a list of 0-based rows so that it serializes
                    // as a JSON array of arrays.
                    this.Source = GetRowsFromConsolidationRange((object[,])sourceData);
                }
                else
                {
                    this.Source = sourceData.ToString();
                }
            }
            catch (Exception exception)
            {
                // The exception is logged and not rethrown, so callers never see a source-read
                // failure.
                OfficeLogger.Error("Failed to get source data for pivot table", exception);
            }
        }

        private static List<string> GetRowFieldsFromPivotTable(PivotTable pivotTable)
        {
            var rows = new List<string>();
            foreach (PivotField field in pivotTable.RowFields)
            {
                rows.Add(field.Name);
            }
            return rows;
        }

        private static List<string> GetColumnFieldsFromPivotTable(PivotTable pivotTable)
        {
            var columns = new List<string>();
            foreach (PivotField field in pivotTable.ColumnFields)
            {
                columns.Add(field.Name);
            }
            return columns;
        }

        private static List<PivotValueField> GetPivotValuesFromPivotTable(PivotTable pivotTable)
        {
            var values = new List<PivotValueField>();
            foreach (PivotField field in pivotTable.DataFields)
            {
                // Function is sent as the enum member name from ToString, not as its numeric
                // value.
                values.Add(new PivotValueField { Name = field.Name, Function = field.Function.ToString() });
            }
            return values;
        }

        /// <summary>
        /// The COM array is read with 1-based bounds, from 1 to GetLength inclusive. A 2x3 input
        /// gives two rows of three items, with [1,1] going to row 0, index 0.
        /// </summary>
        private static List<object[]> GetRowsFromConsolidationRange(object[,] consolidationRanges)
        {
            var consolidationRows = new List<object[]>();
            for (var row = 1; row <= consolidationRanges.GetLength(0); row++)
            {
                var rowArray = new object[consolidationRanges.GetLength(1)];
                for (var column = 1; column <= consolidationRanges.GetLength(1); column++)
                {
                    // The column - 1 shift maps the 1-based COM column index onto the 0-based row
                    // array.
                    rowArray[column - 1] = consolidationRanges[row, column];
                }
                consolidationRows.Add(rowArray);
            }
            return consolidationRows;
        }
    }
}
