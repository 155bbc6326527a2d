/*
 * Declares the chart-list document operations, mostly as tasks: loading the initial list, opening,
 * creating, renaming, saving and deleting documents addressed by FilePathInfo, and editing and
 * storing a document's batch preferences.
 */
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model.Batching;
using BelreVo.Platform.Application.ICS.Model.Documents;
using System.Threading.Tasks;

namespace BelreVo.Platform.Application.ICS.Application.Services
{
    /// <summary>
    /// The members of ChartlistsServices that its callers use through the service; ChartlistsServices implements it.
    /// </summary>
    public interface IChartlistsServices
    {
        Task LoadInitialChartlistDocumentAsync();
        Task SetAllChartsInitialChartlistAsync();
        Task OpenAllChartsListAsync();
        Task RefreshAllChartsAsync();
        Task OpenDocumentAsync();
        /// <summary>
        /// Unlike the parameterless overload, this one takes the path and hands back the opened
        /// ChartlistDocument, with the caller also passing setAsActive.
        /// </summary>
        Task<ChartlistDocument> OpenDocumentAsync(FilePathInfo path, bool setAsActive);
        Task<ChartlistDocument> GetActiveDocumentAsync();
        Task<ChartlistDocument> CreateNewDocumentAsync();
        Task RenameDocumentAsync(FilePathInfo path);
        Task SaveDocumentAsync(ChartlistDocument doc);
        Task DeleteDocumentAsync(FilePathInfo path);
        /// <summary>
        /// The only synchronous member here, so callers cannot await its completion.
        /// </summary>
        void SetCurrentSelectedChartlistDocumentToWorkSpace();
        Task EditDocumentBatchOptionsAsync(ChartlistDocument document);
        Task SaveBatchPreferencesToDocumentAsync(ChartlistDocument document, BatchPreferences batchPreferneces);
    }
}
