using Microsoft.Office.Interop.Excel;
using Newtonsoft.Json;
using System.Collections.Generic;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Model class representing a workbook table.
    /// </summary>
    public class WorkbookTable : IWorkbookObject
    {
        /// <summary>
        /// Workbook object type
        /// </summary>
        [JsonProperty("type")]
        public string Type => "Table";

        /// <summary>
        /// Gets or sets the name of the sheet this table exists within
        /// </summary>
        [JsonProperty("sheetName")]
        public string SheetName { get; set; }

        /// <summary>
        /// Gets or sets the name of this table
        /// </summary>
        [JsonProperty("name")]
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets the address of the range of this table
        /// </summary>
        [JsonProperty("range")]
        public string Range { get; set; }

        /// <summary>
        /// Gets or sets the names of the columns of this table
        /// </summary>
        [JsonProperty("columns")]
        public List<string> Columns { get; set; }

        /// <summary>
        /// Gets or sets the table style type
        /// </summary>
        [JsonProperty("style")]
        public string Style { get; set; }

        /// <summary>
        /// Initializes a new instance of WorkbookTable
        /// </summary>
        /// <param name="table">The COM Object to convert</param>
        /// <param name="sheetName">The name of the sheet that this table is placed upon</param>
        public WorkbookTable(ListObject table, string sheetName = null)
        {
            // sheetName defaults to null, in which case SheetName stays null and is not looked up
            // from the table.
            this.SheetName = sheetName;
            this.Name = table.Name;
            // Range is the full list object range, requested in A1 style so it reads like
            // "$B$2:$E$10".
            this.Range = table.Range.Address[System.Type.Missing, System.Type.Missing, XlReferenceStyle.xlA1, System.Type.Missing, System.Type.Missing];
            // A table without an applied style reports an empty style name.
            this.Style = (table.TableStyle as TableStyle)?.Name ?? string.Empty;
            var columns = new List<string>();
            // Column names keep the table's column order.
            foreach (ListColumn column in table.ListColumns)
            {
                columns.Add(column.Name);
            }
            this.Columns = columns;
        }
    }
}
