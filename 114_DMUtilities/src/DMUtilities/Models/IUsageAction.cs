using System.Collections.Generic;

namespace DMUtilities.Models
{
  /// <summary>
  /// An action whose usage is recorded after it runs.
  /// </summary>
  public interface IUsageAction
  {
    /// <summary>
    /// This identifies which action the recorded properties belong to.
    /// </summary>
    ActionId ActionId { get; }

    // Implementer has the responsibility of caching data for later lookup.
    // This method must be called after executing the action has finished.
    // Format: IEnumerable< { property name, property value, property group Id or 0 } >
    IEnumerable<Dictionary<string, string>> BuildUsageProps();
  }
}
