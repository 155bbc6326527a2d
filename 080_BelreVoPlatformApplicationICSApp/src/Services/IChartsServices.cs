/*
 * Declares chart document operations: creating documents blank or from an existing one, opening,
 * loading, saving, deleting, and looking up document info. It also saves templates and chart-type
 * behaviors to local disk. Most members return tasks, and the save members report a
 * SaveOperationResult.
 */
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace BelreVo.Platform.Application.ICS.Application.Services
{
    /// <summary>
    /// The members of ChartsServices that its callers use through the service; ChartsServices implements it.
    /// </summary>
    public interface IChartsServices
    {
        /// <summary>
        /// fromSyvarel defaults to false and tabLocation to NewTabOptions.CurrentTab, so a
        /// two-argument call targets the current tab.
        /// </summary>
        Task<bool> NewDocumentAsync(string chartName, ChartType chartType, bool fromSyvarel = false, NewTabOptions tabLocation = NewTabOptions.CurrentTab);
        /// <summary>
        /// The two overloads take the source either as a file path or as an already loaded
        /// ChartDocument, with the same defaults as NewDocumentAsync.
        /// </summary>
        Task<bool> NewDocumentFromExistingAsync(string chartName,                                                        ChartDocumentFilePath chartDocumentFilePath,                                                        bool fromSyvarel = false,                                                        NewTabOptions tabLocation = NewTabOptions.CurrentTab);
        Task<bool> NewDocumentFromExistingAsync(string chartName, ChartDocument chartDoc, bool fromSyvarel = false, NewTabOptions tabLocation = NewTabOptions.CurrentTab);
        /// <summary>
        /// Answers for many paths in one awaited call, as a dictionary keyed by FilePathInfo.
        /// </summary>
        Task<IDictionary<FilePathInfo, bool>> DocumentsExist(IEnumerable<FilePathInfo> paths);
        Task OpenEconDocumentAsync();
        Task OpenDocumentAsync();
        void SaveChartDocumentToLocalDisk();
        void SaveChartTemplateToLocalDisk(ChartProxy chart, bool wantsActiveGraph);
        void SaveChartBehaviorToLocalDisk(ChartProxy chart);
        void LoadChartTypeBehavior();
        Task<bool> OpenDocumentAsync(ChartDocument chartDoc, OpenDocumentOptions options, bool fromSyvarel = false);
        Task<bool> OpenDocumentAsync(ChartDocumentFilePath chartDocumentFilePath, OpenDocumentOptions options, bool fromSyvarel = false);
        Task<bool> LoadDocumentAsync(ChartDocument doc);
        Task BlacklistNewNamesAsync(FilePathInfo[] names);
        Task LoadInitialChartDocumentAsync(ICS_Engine engine);
        Task<SaveOperationResult> SaveActiveDocumentAsync();
        Task<SaveOperationResult> SaveDocumentAsync(ChartDocument doc);
        Task SaveActiveDocumentAsAsync();
        void SaveWorkingCharts();
        /// <summary>
        /// Synchronous, unlike the other saves; results over several documents combine as flags, so
        /// one saved and one canceled gives Saved | Canceled (1 | 4 = 5).
        /// </summary>
        SaveOperationResult SaveAllDirtyDocuments();
        Task<SaveOperationResult> SaveAsDocumentAsync(ChartDocument srcDoc);
        Task DeleteChartDocuments(IEnumerable<ChartDocument> docs);
        /// <summary>
        /// Here reload must be passed, whereas GetDocumentInfoAsync defaults it to false.
        /// </summary>
        Task<ChartDocument> GetChartDocumentAsync(ChartDocumentFilePath path, bool reload);
        Task<Model.Documents.DocumentInfo> GetDocumentInfoAsync(ChartDocumentFilePath filePath, bool reload = false);
        Model.Documents.DocumentInfo GetActiveChartDocumentInfo();
        Task<Model.Documents.DocumentInfo> GetActiveChartDocumentInfoAsync();
        Task<ChartDocument> GetActiveChartDocumentAsync();
        FilePathInfo GenerateWorkingFilePath();
        /// <summary>
        /// Dispose is declared directly rather than through IDisposable, so a using statement on an
        /// IChartsServices reference does not compile.
        /// </summary>
        void Dispose();
    }
}
