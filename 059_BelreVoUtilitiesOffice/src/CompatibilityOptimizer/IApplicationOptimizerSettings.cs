/*
 * Declares the settings one application gives the compatibility optimizer; only the monitor DPI
 * can be set.
 */
namespace BelreVo.Utilities.Office.CompatibilityOptimizer
{
    internal interface IApplicationOptimizerSettings
    {
        string Name { get; }
        bool ShouldOptimizeForCompatibility { get; }
        int? RenderForMonitorDpi { get; set; }
        bool IsOffice16Installed { get; }
    }
}
