using System;
using System.ComponentModel;

namespace DMUtilities
{
  /// <summary>
  /// Component Guids for Prometheus Extension Manager process component.
  /// These guids are set in CommonAssemblyInfo.cs and are used by
  /// Prometheus Extension Manager to control component loading.
  /// </summary>
  public static class PrometheusGuids
  {
    /// <summary>
    /// Guid for the FastTrackExamples menu.
    /// </summary>
    public const string FastTrackExamples = "{ED3CAFE1-04E9-456E-A4EC-A34AD741FE9D}";

    /// <summary>
    /// Guid for the Print Workbook menu.
    /// </summary>
    public const string PrintWorkbook = "{1D37839F-058B-4386-A174-5862B19EB621}";
  }
}
