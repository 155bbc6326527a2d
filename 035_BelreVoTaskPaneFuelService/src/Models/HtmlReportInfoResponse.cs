/*
 * Report info as string-keyed dictionaries of string-keyed arbitrary values.
 */
using System.Collections.Generic;

namespace BelreVo.TaskPane.FuelService.Models
{
  public class HtmlReportInfoResponse
  {
    public Dictionary<string, Dictionary<string, object>> ReportInfo { get; set; }
  }
}
