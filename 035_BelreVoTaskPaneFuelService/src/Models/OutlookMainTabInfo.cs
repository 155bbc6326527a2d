/*
 * Lists main tab features, each with a name, a dependent report, and flags for needing a
 * connection and being enabled.
 */
using System.Collections.Generic;

namespace BelreVo.TaskPane.FuelService.Models
{
  public class OutlookMainTabFeature
  {
    public string Name { get; set; }

    public bool IsConnectionRequired { get; set; }

    public string DependentReport { get; set; }

    public bool IsEnabled { get; set; }
  }

  public class OutlookMainTabInfo
  {
    public List<OutlookMainTabFeature> Features { get; set; }
  }
}
