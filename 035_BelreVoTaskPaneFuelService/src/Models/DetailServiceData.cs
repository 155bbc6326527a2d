/*
 * Bundles formula data with audit data; IsValid is true exactly when AuditData is not null,
 * whatever FormulaData holds.
 */
using System.Collections.Generic;

namespace BelreVo.TaskPane.FuelService.Models
{
  public class DetailServiceData
  {
    public List<FormulaInfo> FormulaData { get; set; }

    public AuditInfo AuditData { get; set; }

    public bool IsValid { get { return AuditData != null; } }
  }
}
