using System.Threading.Tasks;

using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.Exporting
{
    /// <summary>
    /// Interface for services related to chart exporting.
    /// </summary>
    public interface IChartExportService
    {
        Task CopyToClipboardAsync(ChartProxy chart, ChartClipboardFormat format);

        /// <summary>
        /// Asynchronous; yields a string for the chart it prepares.
        /// </summary>
        Task<string> PrepareActiveChartAsync(ChartProxy chart);

        Task DownloadToExcelAsync(ChartProxy chart, ExcelDownloadMode mode, ExcelDownloadTarget target);
    }

    /// <summary>
    /// Possible types of Excel-downloading that can be done.
    /// </summary>
    public enum ExcelDownloadMode
    {
        /// <summary>
        /// The numbers are explicit, so integer values already stored or passed keep their meaning
        /// if members are reordered.
        /// </summary>
        FetchCodes = 0,
        RawData = 1,
        FetchFqlCodes = 2
    }

    /// <summary>
    /// Possible targets for where computed data should be downloaded to.
    /// </summary>
    public enum ExcelDownloadTarget
    {
        /// <summary>
        /// The numbers are explicit for the same reason; the worksheet layout depends on the chosen
        /// value.
        /// </summary>
        SingleWorksheet = 0,
        SeparateWorksheets = 1
    }
}
