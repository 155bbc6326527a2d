/*
 * Request arguments for get_formula: formula name, screening flag, external arguments and date
 * merging, with IncludeDetails on and ForceRefresh off after construction.
 */
using System.Collections.Generic;

namespace BelreVo.TaskPane.FuelService.Services
{
  public class FormulaServiceArgs : ServiceArgsBase
  { 

    public FormulaServiceArgs(string name, bool isScreening, List<string> externalArguments, bool mergeDates) : base(ServiceVersion.TaskPaneService)
    {
      ForceRefresh = false;
      Name = name;
      IncludeDetails = true;
      IsScreening = isScreening;
      ExternalArguments = externalArguments;
      MergeDates = mergeDates;
    }

    public string Name { get; set; }

    public bool IncludeDetails { get; set; }

    public bool IsScreening { get; set; }

    public List<string> ExternalArguments { get; set; }

    public bool MergeDates { get; set; }

    /// <summary>
    /// FormulaService hands this to ServiceRequest as a separate parameter; callers set it after
    /// construction to force a fresh request.
    /// </summary>
    public bool ForceRefresh;
  }
}
