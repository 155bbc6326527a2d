/*
 * Holds a workbook connection's name, description and type as properties that Newtonsoft.Json maps
 * to lowercase JSON keys.
 */
using System;
using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote
{
	public class ExcelWorkbookConnection
	{
		[JsonProperty("name")]
		public string Name { get; set; }


		[JsonProperty("description")]
		public string Description { get; set; }

		
		[JsonProperty("type")]
		public string Type { get; set; }
    }
}
