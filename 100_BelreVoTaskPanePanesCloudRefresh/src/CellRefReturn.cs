/*
 * Builds the JSON reply sent to the web page after a cell or range is picked. It holds the picked
 * address in full form, the active workbook's full path, and a map from each non-empty cell's full
 * address to its text content. The parameterless constructor lets Json.NET create an empty
 * instance.
 */
using System;
using System.Collections.Generic;
using BelreVo.Utilities.Office.Excel;
using Newtonsoft.Json;

namespace BelreVo.TaskPane.Panes.CloudRefresh
{
#pragma warning disable CA1812
    internal class CellRefReturn
    {
        public CellRefReturn()
        {
        }

        public CellRefReturn(ExcelApplication excel, string address)
        {
            Address = excel.GetFullAddressFromLocalAddress(address);
            // An empty string, not null, is sent when no workbook is active.
            WorkbookPath = excel.ActiveWorkbook?.FullName ?? "";

            Values = new Dictionary<string, string>();

            var range = excel.GetRange(address);
            if (range != null)
            {
                foreach (Microsoft.Office.Interop.Excel.Range cell in range.Cells)
                {
                    var value = cell.GetContentAsString();
                    // Empty cells are skipped, so an all-blank range yields an empty map.
                    if (!String.IsNullOrEmpty(value))
                    {
                        var vAddress = excel.GetFullAddressFromLocalAddress(cell.SafeGetAddress());
                        Values[vAddress] = value;
                    }
                }
            }
        }

        [JsonProperty("address")]
        public string Address { get; set; }

        [JsonProperty("workbookPath")]
        public string WorkbookPath { get; set; }

        [JsonProperty("values")]
        public Dictionary<string, string> Values { get; set; }
    }
#pragma warning restore CA1812
}
