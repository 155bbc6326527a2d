/*
 * Declares developer tools: exporting chart fetches, formula metadata, benchmark resolutions,
 * chart-type behaviors and application state. It also saves and loads documents, templates and
 * drawing-tool options on local disk, and sets the data cache.
 */
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using System.Threading.Tasks;

namespace BelreVo.Platform.Application.ICS.Application.Services
{
    /// <summary>
    /// The members of DeveloperToolService that its callers use through the service; DeveloperToolService implements it.
    /// </summary>
    public interface IDeveloperToolService
    {
        Task SaveActiveChartlistDocumentToLocalDiskAsync();
        /// <summary>
        /// Several Export members return void despite the Async suffix, so callers cannot await
        /// them.
        /// </summary>
        void ExportAllChartFqlFetchesAsync( ChartProxy chart );
        void ExportAllFormulaMetadataFetchesAsync();
        void ExportAllChartTimeSalesFetchesAsync( ChartProxy chart );
        void ExportAllBenchmarkResolutionsAsync();
        Task LoadTemplateFromLocalDiskAsync();
        Task SaveChartDocumentToOnline();
        Task LoadChartDocumentFromLocalDiskAsync();
        Task SaveActiveChartDocumentTemplateXmlBeforeLoadingToLocalDiskAsync();
        Task SaveActiveChartDocumentJsonBeforeLoadingToLocalDiskAsync();
        Task ExportAllChartTypeBehaviorsAsync();
        Task ExportApplicationStateAsync();
        void LaunchDebugParameterController( EngineProxy engine );
        void ToggleAutomationVisualizer();
        Task SaveDrawingToolConfigurationOptionsToLocalDiscAsync();
        Task LoadDrawingToolConfigurationOptionsFromLocalDiscAsync();
        Task SaveChartlistFromSelectedChartFolderAsync();
        /// <summary>
        /// DataCacheTime is a plain int with no unit in its type, and DataCacheMode takes a
        /// CacheMode; both are settable.
        /// </summary>
        int DataCacheTime { get; set; }
        CacheMode DataCacheMode { get; set; }
    }
}
