using BelreVo.OpenTracing;
using BelreVo.Utilities.Atlas;
using OpenTracing;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using static BelreVo.LEO.CoiHook.CydaDex.ProcessedCydaDex;

namespace BelreVo.LEO.CoiHook.CydaDex
{
    /// <summary>
    /// Encapsulate all the work required to handle a formula request
    /// </summary>
    public class FormulaWork
    {
        /// <summary>
        /// Get a processed Table object for this work
        /// </summary>
        public readonly IProcessedTable Table;

        /// <summary>
        /// Logger (thread specific)
        /// </summary>
        private readonly ThreadLogger _logger;

        /// <summary>
        /// Cancellation token
        /// </summary>
        private readonly CancellationToken _token;

        /// <summary>
        /// Work queue for the main thread to be able to interact with Excel application
        /// </summary>
        private readonly IAsyncExecutor _mainThreadWorkQueue;

        /// <summary>
        /// Callback to Update the progress meter
        /// </summary>
        private readonly Action _callUpdateProgressMeter;

        /// <summary>
        /// Downloader bits
        /// </summary>
        private CydaDexService _service;

        /// <summary>
        /// Parent tracing span (Outputter span will be a child of this)
        /// </summary>
        private ISpan _parentSpan;

        /// <summary>
        /// Create a formula work object
        /// </summary>
        /// <param name="formula"></param>
        /// <param name="token"></param>
        /// <param name="executor"></param>
        /// <param name="updateProgressMeter"></param>
        public FormulaWork(CydaDexFormula formula, CancellationToken token, IAsyncExecutor executor, Action updateProgressMeter, ISpan parentSpan)
        {
            // Formulas that are not CydaDex formulas are handled as refreshable reports.
            if (!formula.IsACydaDex)
                Table = new ProcessedRefreshableReport(formula);
            else
                Table = new ProcessedCydaDex(formula);

            _logger = new ThreadLogger(nameof(FormulaWork));
            _token = token;
            _mainThreadWorkQueue = executor;
            _callUpdateProgressMeter = updateProgressMeter;
            _parentSpan = parentSpan;
        }

        /// <summary>
        /// Fetch the table object
        /// </summary>
        /// <returns></returns>
        public async Task<TableHolder> FetchTable()
        {
            _logger.Log("   --> Adding formula task for " + Table.Formula.Tag);

            using (var fetchSpan = Tracing.ForTable(Tracing.InitClientSpan("cydadex - fetch"), Table.Formula).AsChildOf(_parentSpan).StartDisposableSpan())
            {
                // A local file, named by the formula or by the registry, takes precedence; the
                // service is only called and created when no file is configured.
                var result = FetchTableFromFile();

                if (result == null)
                {
                    _service = new CydaDexService(fetchSpan.Span);
                    result = await FetchTableFromServiceAsync().ConfigureAwait(false);
                }

                return result;
            }
        }

        /// <summary>
        /// Fetch and Output a fdsreport formula result
        /// </summary>
        public async Task FetchAndOutputTable()
        {
            // The fetched holder is disposed after output, whether output succeeds or throws.
            using (var fetchResult = await FetchTable().ConfigureAwait(false))
            {
                // Maybe caller cancelled
                _token.ThrowIfCancellationRequested();

                _logger.Log("    Task continuation from fetch to output for " + Table.Formula.Tag);
                //Well, this will always be a fdsreport... but for consistency only check "IsExcelFile"!
                switch (fetchResult.Type)
                {
                    case TableDataType.ExcelFile:
                        await OutputExcelDownload(fetchResult).ConfigureAwait(false);
                        break;
                    default:
                        await OutputAllChunksAsync(fetchResult.Packages).ConfigureAwait(false);
                        break;
                }
            }
        }

        /// <summary>
        /// Copy the excel file content to the report output area (replacing what was there before)
        /// </summary>
        /// <param name="fetchResult"></param>
        /// <returns></returns>
        private async Task OutputExcelDownload(TableHolder fetchResult)
        {
            await CopyExcelContentToReportOutput(fetchResult.ExcelFilename).ConfigureAwait(false);
        }

        private async Task CopyExcelContentToReportOutput(string excelFilename)
        {
            _logger.Log("CopyExcelContentToReportOutput - enter");

            // Both checks run on the calling thread so a missing file fails before any main-thread
            // work is queued.
            if (string.IsNullOrEmpty(excelFilename))
            {
                throw new Exception("No Excel filename specified for rendering");
            }

            if (!File.Exists(excelFilename))
            {
                throw new Exception("Unable to find Excel file " + excelFilename);
            }

            Exception errorFromMainThread = null;

            // Excel interop must run on the main thread; exceptions are captured there and
            // rethrown here so the awaiting caller sees them.
            await _mainThreadWorkQueue.EnqueueAsync(() =>
            {
                try
                {
                    CallUpdateProgressMeter();

                    _token.ThrowIfCancellationRequested();

                    ExcelFileOutputter.WriteExcelFileContent(excelFilename, Table, _token);
                }
                catch (Exception exc)
                {
                    Log.Error($"Failed to render excel workbook {excelFilename} for FDSREPORT formula in {Table.Formula.Address}", exc);
                    errorFromMainThread = exc;
                }
            }).ConfigureAwait(false);

            // The message is appended even when empty so the exit line is always logged.
            _logger.Log("CopyExcelContentToReportOutput - exit " + Table.Formula.Tag + " | " + errorFromMainThread?.Message + " ");

            if (errorFromMainThread != null)
                throw errorFromMainThread;
        }

        private TableHolder FetchTableFromFile()
        {
            // The formula's own file request wins over the registry setting.
            var filename = GetFileFromFormula() ?? GetFileFromRegistry();
            if (filename == null)
                return null;

            // Once a file is configured, its absence is an error rather than a fallback to the
            // service.
            if (!File.Exists(filename)) throw new FileNotFoundException($"Local response file {filename} not found!");

            TableHolder result = null;
            var fileInfo = new FileInfo(filename);      // Ctor will resolve file to fullname

            // Any extension containing "xls" (e.g. .xls, .xlsx, .xlsm) is treated as a workbook;
            // everything else is parsed as JSON into a single package.
            if (fileInfo.Extension.ToLower().Contains("xls"))
                result = new TableHolder(filename, needCleanUp: false);
            else
            {
                // Assume json
                string rawJson = File.ReadAllText(filename);
                result = new TableHolder(new List<StachPackage> { StachPackage.CreateFromJson(rawJson) });
            }

            return result;
        }

        /// <summary>
        /// Return the filename from which to pull the resultant Excel file, if specified in the formula
        /// </summary>
        /// <returns>Name of file to pull results from, if it exists, otherwise NULL</returns>
        private string GetFileFromFormula()
        {
            // Only AlvatecReport formulas can ask for a local file; for them the cast always
            // succeeds.
            return Table.Formula.Type == TableFormulaType.AlvatecReport && (Table.Formula as AlvatecReportFormula).IsRequestForLocalFile(out var filename) ? filename : null;
        }

        /// <summary>
        /// Return the filename from which to pull the Excel result, if specified in the registry
        /// </summary>
        /// <returns>Name of file to pull results from, if it exists, otherwise NULL</returns>
        private string GetFileFromRegistry()
        {
            string registryKeyNameNone = string.Empty;

            //See if we need to get a local Excel file (dev hook - normally downloaded!)
            if (!RegistryHelper.RegistryKeyExists("CYDADEX", "GetResultFromJson"))
                return null;

            // I.e. 'A1", in "FactivaSample!A1"
            string addressNoWorkbook = Table.Formula.Address.Substring(Table.Formula.Address.IndexOf("!") + 1);

            // 1) See if registry contains a particular CYDADEX cell address
            // 2) If no setting for this specific address, see if there exists an empty registry key name
            //      indicating that we should pull results from this file for any request
            string resultFromJsonCydaDexRegPath = "CYDADEX\\GetResultFromJson";
            // A value stored under this cell's address wins; otherwise the key's default value,
            // under the empty name, applies to every request.
            string registryKeyNameForResultFromJson = RegistryHelper.RegistrySettingExists(resultFromJsonCydaDexRegPath, addressNoWorkbook) ? addressNoWorkbook : registryKeyNameNone;

            string localFileNameWithFullPath = RegistryHelper.GetRegistryStringSetting(resultFromJsonCydaDexRegPath, registryKeyNameForResultFromJson);

            // A blank registry value means no local file, so the service is used.
            return string.IsNullOrWhiteSpace(localFileNameWithFullPath) ? null : localFileNameWithFullPath;
        }

        /// <summary>
        /// Fetch the table data for this formula from the service
        /// </summary>
        /// <returns></returns>
        private async Task<TableHolder> FetchTableFromServiceAsync()
        {
            //Start CydaDex/Excel request
            var receiver = await _service.RequestTableDataAsync(Table, _token).ConfigureAwait(false);

            // Maybe it was a long wait, they're sick of waiting for this request! 😆
            _token.ThrowIfCancellationRequested();

            _logger.Log("Request complete -- getting results for " + Table.Formula.Tag);

            //Then wait for all chunks from result
            var tableData = await receiver.ReceiveDataAsync().ConfigureAwait(false);

            _logger.Log("All chunks received for " + Table.Formula.Tag);

            return tableData;
        }

        /// <summary>
        /// Output all the chunks to Excel
        /// </summary>
        /// <param name="tablePackages"></param>
        /// <returns></returns>
        private async Task OutputAllChunksAsync(List<StachPackage> tablePackages)
        {
            _logger.Log("OutputAllChunksAsync - enter");

            // An empty result counts as a failure, not as an empty table.
            if (tablePackages == null || !tablePackages.Any())
            {
                _logger.Log("** No result for " + Table.Formula.Tag);
                throw new Exception("No results returned from CYDADEX service");
            }

            Exception errorFromMainThread = null;

            // Output must run on the main thread
            await _mainThreadWorkQueue.EnqueueAsync(() =>
            {
                using (var outputSpan = Tracing.ForTable(OtExtensions.InitSpan("cydadex - excel output"), Table.Formula).AsChildOf(_parentSpan).StartDisposableSpan())
                {
                    foreach (var package in tablePackages)
                    {
                        _logger.Log("OutputAllChunksAsync - output chunk for " + Table.Formula.Tag);

                        try
                        {
                            CallUpdateProgressMeter();

                            _token.ThrowIfCancellationRequested();

                            Outputter.WriteOutChunk(Table, package, _token);
                        }
                        catch (Exception exc)
                        {
                            Log.Error($"Chunk write failure for CYDADEX formula in {Table.Formula.Address}", exc);
                            // Only the last failure is kept and rethrown after all chunks have
                            // been attempted.
                            errorFromMainThread = exc;
                        }
                    }
                }
            }).ConfigureAwait(false);

            _logger.Log("OutputAllChunksAsync - exit " + Table.Formula.Tag + " | " + errorFromMainThread?.Message + " ");

            if (errorFromMainThread != null)
                throw errorFromMainThread;
        }

        /// <summary>
        /// Call to update the progressmeter, passed into the constructor
        /// </summary>
        private void CallUpdateProgressMeter()
        {
            _callUpdateProgressMeter?.Invoke();
        }
    }
}
