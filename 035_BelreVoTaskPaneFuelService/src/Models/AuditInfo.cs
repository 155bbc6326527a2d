/*
 * Plain data for auditing one value: company, symbol, calendar and formula, current and original
 * value, date and source, flags for mixed currencies, nested formulas, an HTML report and a data
 * item section, plus its parts, operators and secondary entries.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace BelreVo.TaskPane.FuelService.Models
{
  public class AuditInfo
  {
    public string CompanyName { get; set; }

    public string CompanyReport { get; set; }

    public string Symbol { get; set; }

    public string Calendar { get; set; }

    public string Formula { get; set; }

    public string Value { get; set; }

    public string OriginalValue { get; set; }

    public string Date { get; set; }

    public string Source { get; set; }

    public bool HasMixedCurrencies { get; set; }

    public bool HasNestedFormula { get; set; }

    public bool HasHtmlReport { get; set; }

    public bool HasDataItemSection { get; set; }

    public string NaReasonWarningMessage { get; set; }

    public List<AuditPart> Parts { get; set; }

    public List<string> Operators { get; set; }

    public List<AuditControlSecondaryItem> SecondaryItems { get; set; }
  }
}
