using System.Collections.Generic;

namespace BelreVo.LEO.CoiHook
{
  // This interface exist for purpose of segregation and code coverage of the
  // record restore, allowing us to eventually refactor how restoration of filters work.
  internal interface IFilterSaver
  {
    /// <summary>
    /// True when some worksheet's filters could not be restored. The names of those sheets are held
    /// in the set below.
    /// </summary>
    bool HasFilterErrors { get; }
    HashSet<string> WorksheetNamesWithFilterErrors { get; }
    /// <summary>
    /// The flag says whether restoring may switch Excel calculation to manual.
    /// </summary>
    void RestoreFilters(bool canSetCalcToManual);
    FilterMetric GetFilterMetrics();
  }
}
