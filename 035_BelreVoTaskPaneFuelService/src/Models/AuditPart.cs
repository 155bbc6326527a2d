/*
 * One piece of an audited value: labels, tooltip, value and scaling factor, its formula with and
 * without arguments, a nesting Level, and free-form dictionaries for log details and HTML report
 * state.
 */
using System.Collections.Generic;

namespace BelreVo.TaskPane.FuelService.Models
{
  public class AuditPart
  {
    public string AuditLabel { get; set; }

    public string ParentLabel { get; set; }

    public string ChildLabel { get; set; }

    public string Tooltip { get; set; }

    public string Value { get; set; }
    public string ScalingFactor { get; set; }

    public string Syvarel { get; set; }

    public string FqlFormula { get; set; }

    public string FqlFormulaWithArgs { get; set; }

    public int Level { get; set; }

    public Dictionary<string, string> LogInfo { get; set; }

    public Dictionary<string, object> HtmlReportState { get; set; }
  }
}
