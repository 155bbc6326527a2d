/*
 * Exports the active chart to the clipboard, to an XML string, or to a spreadsheet download
 * handler that is started by URL. Clipboard and XML exports first build an ActiveChartDocument
 * from the current chart and styleset without blocking. Then, on the UI thread, they push that
 * document into the chart wrapper together with temporary attribute overrides, run one wrapper
 * action, and revert the overrides when the returned handle is disposed. The overrides are layered
 * as IDisposable handles, so each change made for an export is undone by its own handle. The
 * spreadsheet download writes temp files, maps the mode and target to a numeric flag, and starts a
 * launch URL.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Diagnostics;
using System.Diagnostics.Contracts;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Windows;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Composition;
using BelreVo.Platform.Application.ICS.General.Exporting;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.Logging;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Interop.WelleDorUnicode;

namespace BelreVo.Platform.Application.ICS.Application.Exporting
{
    /// <summary>
    /// Imported service for Chart Exporting
    /// </summary>
    [PartCreationPolicy(CreationPolicy.NonShared), Export(typeof(IChartExportService))] // must be non-shared to get a fresh copy of ChartWrapper
    public class ChartExportService : IChartExportService
    {
        /// <summary>Provides access to the Chart Coordinator.</summary>
        private readonly ICoordinator _coordinator;

        /// <summary>The API wrapper for the FDS Chart API.</summary>
        private readonly IChartWrapper _chartWrapper;
        /// <summary>
        /// Services for fetching the active chart document, showing prompts and message boxes, and
        /// fetching the current styleset.
        /// </summary>
        private readonly IChartsServices _chartService;
        private readonly IDialogServices _dialogService;
        private readonly IStylesetsServices _stylesetService;

        /// <summary>
        /// Gets the dirty chart file path info for copy to clipboard exporting.
        /// </summary>
        /// <value>The file path info.</value>
        private FilePathInfo ExportedChartPath
        {
            get
            {
                // A new FilePathInfo is built on every read, so each exported copy gets its own
                // instance. It gives the copied chart document a location apart from the source
                // chart's path.
                return new FilePathInfo
                {
                    Volume = "*NEW_CHART:",
                    Directory = "/",
                    Name = "ExportedChart",
                    Signature = ".ICS_CHART"
                };
            }
        }
        /// <summary>
        /// Combines the model State and the static resource manager. This class uses it only to
        /// read and write the remembered active chart size settings.
        /// </summary>
        private readonly ControllerStateWrapper _state;

        /// <summary>
        /// Initializes a new instance of the <see cref="ChartExportService" /> class.
        /// </summary>
        /// <param name="serviceProvider">The UI service provider.</param>
        [ImportingConstructor]
        public ChartExportService([UIServices] IServiceProvider serviceProvider)
        {
            Contract.Requires(serviceProvider != null);

            // All services are resolved once here and kept for the life of this non-shared
            // instance.
            _coordinator = serviceProvider.GetServiceOrThrow<ICoordinator>();
            _chartWrapper = serviceProvider.GetServiceOrThrow<IChartWrapper>();
            _chartService = serviceProvider.GetServiceOrThrow<IChartsServices>();
            _dialogService = serviceProvider.GetServiceOrThrow<IDialogServices>();
            _stylesetService = serviceProvider.GetServiceOrThrow<IStylesetsServices>();
            _state = new ControllerStateWrapper(serviceProvider.GetServiceOrThrow<BelreVo.Platform.Application.ICS.Model.State>(),
                                                serviceProvider.GetServiceOrThrow<IStaticResourceManager>());
        }

        /// <inheritdoc/>
        public Task CopyToClipboardAsync(ChartProxy chart,
                                         ChartClipboardFormat format)
        {
            Contract.Requires(chart != null);

            // The payload is built inside a lambda, so the chart path, behavior key and format are
            // read only when the logging call invokes it.
            LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "CopyToClipboard", () =>
                                                                new
                                                                {
                                                                    FilDocumentInfo = chart.DocumentInfo.GuiFilePathInfo.ToString(),
                                                                    CreationProcedure = chart.ChartTypeBehaviorKey,
                                                                    Code = format.ToString()
                                                                });

            Task returnTask;
            // Only ActiveChart takes the asynchronous path; every other format goes straight to
            // the wrapper.
            if(format == ChartClipboardFormat.ActiveChart)
            {
                // we need to redirect to the active chart in order to handle the new ICS-only copying to clipboard methods
                returnTask = this.CopyAsActiveChartAsync(chart);
            }
            else
            {
                // This copy runs synchronously on the calling thread, so the work is already done
                // when Tasks.NoOp is returned.
                this._chartWrapper.CopyToClipboard(format);

                returnTask = Tasks.NoOp;
            }          

            Contract.Ensures(returnTask != null); // Encoded for Contracts via http://stackoverflow.com/questions/2068432/allow-users-to-write-contract-ensures-t-f-result-t-httpurl
            return returnTask;
        }

        /// <inheritdoc/>
        public Task<string> PrepareActiveChartAsync(ChartProxy chart)
        {
            Contract.Requires(chart != null);

            // Preparation fetches the chart and styleset asynchronously; the XML is read on the UI
            // thread only if that preparation ran to completion.
            var preparedDoc = this.PrepareActiveChartDocumentAsync();
            var returnTask = this._coordinator.ContinueOnUI(preparedDoc, activeChartDoc =>
                                                            {
                                                                // A null size sets CopyAsNaturalSize to false. The
                                                                // using block restores every temporary attribute and
                                                                // clears the injected document even if GetXMLString
                                                                // throws.
                                                                using (this.SetTemporaryActiveChartState(activeChartDoc, null))
                                                                {
                                                                    // The string returned by the GetXMLString action
                                                                    // becomes the result of the returned task.
                                                                    return this._chartWrapper.ObjectAction<string>(string.Empty, ActionFlags.ACTION_NO_FLAGS, "GetXMLString", string.Empty);
                                                                }
                                                            }, TaskContinuationOptions.OnlyOnRanToCompletion);

            Contract.Ensures(returnTask != null); // Encoded for Contracts via http://stackoverflow.com/questions/2068432/allow-users-to-write-contract-ensures-t-f-result-t-httpurl
            return returnTask;
        }

        /// <summary>
        /// Copies the active chart as an image at a size picked by the stored size mode: prompt,
        /// explicit, or neither. In the last case size stays null and CopyAsNaturalSize is set to
        /// false.
        /// </summary>
        private Task CopyAsActiveChartAsync(ChartProxy chart)
        {
            Contract.Requires(chart != null);

            var storedSize = this._state.ActiveChartSize;
            PhysicalSize size = null;
            // In prompt mode the dialog opens with the last prompted size and writes the user's
            // choice back through the ref parameter.
            if(storedSize.Mode == ActiveChartSizeMode.PromptOnExportForSize)
            {
                size = storedSize.PromptSize;
                var wasOk = this._dialogService.LaunchSizeSelectorDialog(ExportingResources.PromptForSizeDialogTitle, ExportingResources.PromptForSizeDialogMessage, ref size);
                // Cancelling returns before any state is saved or the chart wrapper is touched.
                if(!wasOk)
                {
                    // the user cancelled the dialog, just no-op immediately
                    return Tasks.NoOp;
                }

                // we need to store this size
                this._state.ActiveChartSize = storedSize.With(mode: null, explicitSize: null, promptSize: size);
            }

            // The mode is read from the snapshot taken before the prompt, so at most one of the
            // two branches applies; in any other mode size stays null.
            if(storedSize.Mode == ActiveChartSizeMode.ExplicitSize)
            {
                size = storedSize.ExplicitSize;
            }

            if(size != null)
            {
                var widthInPixels = size.Unit.ConvertTo(size.Width, LengthUnit.Pixels);
                var heightInPixels = size.Unit.ConvertTo(size.Height, LengthUnit.Pixels);
                var sizeInPixels = new global::System.Windows.Size((double)widthInPixels, (double)heightInPixels);
            }

            // This is the same preparation that PrepareActiveChartAsync uses; the clipboard action
            // runs on the UI thread only if it ran to completion.
            var preparedDoc = this.PrepareActiveChartDocumentAsync();
            var returnTask = this._coordinator.ContinueOnUI(preparedDoc, activeChartDoc =>
                                                            {
                                                                using(this.SetTemporaryActiveChartState(activeChartDoc, size))
                                                                {
                                                                    // The MENU action with SYS_CLIPOBJECT runs while the
                                                                    // exported document and size overrides are in place;
                                                                    // disposing the handle right after reverts them.
                                                                    this._chartWrapper.ObjectAction(string.Empty, ActionFlags.ACTION_NO_FLAGS, "MENU", "SYS_CLIPOBJECT");
                                                                }
                                                            }, TaskContinuationOptions.OnlyOnRanToCompletion);

            Contract.Ensures(returnTask != null); // Encoded for Contracts via http://stackoverflow.com/questions/2068432/allow-users-to-write-contract-ensures-t-f-result-t-httpurl
            return returnTask;
        }

        /// <summary>
        /// Prepares an <see cref="ActiveChartDocument"/> to be used in the active chart process.
        /// </summary>
        /// <returns>The prepared <see cref="ActiveChartDocument"/></returns>
        protected virtual Task<ActiveChartDocument> PrepareActiveChartDocumentAsync()
        {
            // setup the chart doc to export
            var getChartDoc = this._chartService.GetActiveChartDocumentAsync();
            // Both requests start before either is awaited, so the chart and the styleset are
            // fetched at the same time.
            var getStylesetDoc = this._stylesetService.GetCurrentStylesetAsync();
            var returnTask =
                this._coordinator.ContinueOnUI(Tasks.WhenAll(getChartDoc, getStylesetDoc),
                                               () =>
                                               {
                                                   // Result does not block here, because the
                                                   // continuation runs only after WhenAll has finished
                                                   // and only if it ran to completion.
                                                   var doc = getChartDoc.Result;
                                                   var styleDoc = getStylesetDoc.Result;

                                                   // The chart is copied with a DocumentInfo pointed at
                                                   // ExportedChartPath, so the exported document does
                                                   // not carry the source chart's file location.
                                                   return new ActiveChartDocument(
                                                       ChartDocument.CopyDocument(
                                                           doc,
                                                           DocumentInfo.CopyDocument(doc.DocumentInfo, this.ExportedChartPath)),
                                                       styleDoc,
                                                       string.Empty);
                                               },
                                               TaskContinuationOptions.OnlyOnRanToCompletion);

            return returnTask;
        }

        /// <summary>Special method to set the Active Chart State during active chart creation.</summary>
        /// <param name="document">The document.</param>
        /// <param name="size">The explicit size to copy the image.</param>
        /// <returns>IDisposable handle that sets the values back</returns>
        private IDisposable SetTemporaryActiveChartState(ActiveChartDocument document,
                                                         PhysicalSize size)
        {
            Contract.Requires(document != null);

            IDisposable sizeHandle;
            // Series interactions are turned off first, before any size or document attribute
            // changes.
            var seriesInteractionHandle = this.TurnOffSeriesInteractions();

            // Without a size, CopyAsNaturalSize is set to false. With a size, it is set to true
            // and NaturalX and NaturalY carry the size in whole pixels.
            if(size == null)
            {
                sizeHandle = this.SetTemporaryAttribute(string.Empty, "CopyAsNaturalSize", false);
            }
            else
            {
                // The cast to int drops any fraction, so a width that converts to 640.8 pixels is
                // sent as 640.
                var widthInPixels = (int)LengthUnit.Pixels.ConvertFrom(size.Width, size.Unit);
                var heightInPixels = (int)LengthUnit.Pixels.ConvertFrom(size.Height, size.Unit);
                sizeHandle = new CompositeDisposable(
                    this.SetTemporaryAttribute(string.Empty, "CopyAsNaturalSize", true),
                    this.SetTemporaryAttribute(string.Empty, "NaturalX", widthInPixels),
                    this.SetTemporaryAttribute(string.Empty, "NaturalY", heightInPixels));
            }

            // The document is serialized and injected as IC_DOCUMENT, with flags marking the write
            // as a permanent overwrite that does not change the window.
            var chartDocument = ActiveChartDocument.Serialize(document);
            this._chartWrapper.SetAttribute(string.Empty, SetFlags.SET_NO_FLAGS | SetFlags.PermanentOverwrite | SetFlags.DoesNotChangeWindow, "IC_DOCUMENT", chartDocument);

            // Disposal first clears IC_DOCUMENT with an empty string, this time also flagged not
            // to update the system active chart. It then reverts the size attributes and finally
            // the series interaction modes.
            var returnValue = new DisposableHandle(() =>
                                                   {
                                                       this._chartWrapper.SetAttribute(string.Empty, SetFlags.SET_NO_FLAGS | SetFlags.PermanentOverwrite | SetFlags.DoNotUpdateSystemActiveChart | SetFlags.DoesNotChangeWindow, "IC_DOCUMENT", string.Empty);
                                                       sizeHandle.Dispose();
                                                       seriesInteractionHandle.Dispose();
                                                   });
            Contract.Ensures(returnValue != null);
            return returnValue;
        }

        /// <summary>Special method to turn on <see cref="SeriesInteractionModes.None"/> during active chart creation.</summary>
        /// <returns>IDisposable handle that sets the values back</returns>
        private IDisposable TurnOffSeriesInteractions()
        {
            // Each object name returned by the base-only GlobalChildListOfClass attribute gets
            // InteractivityMode set to INTERACTIVITY_NONE. ToArray forces those writes to happen
            // now, rather than whenever the lazy sequence would next be enumerated.
            var interactionList = this._chartWrapper.GetAttribute<IEnumerable<string>>(string.Empty, GetFlags.GET_NO_FLAGS | GetFlags.GET_BASE_ONLY_VALUE, "GlobalChildListOfClass")
                                                    .Select(objectName => this.SetTemporaryAttribute(objectName, "InteractivityMode", (int)BelreVo.Interop.WelleDor.InteractivityMode.INTERACTIVITY_NONE)).ToArray();

            // Disposing the composite restores each object's interactivity through its own handle.
            var returnValue = new CompositeDisposable(interactionList);
            Contract.Ensures(returnValue != null);
            return returnValue;
        }

        /// <summary>
        /// Special method to set a chart attribute temporarily for exporting purposes
        /// sets a "Base" attribute properly if it has been overridden for its exporting.
        /// </summary>
        /// <typeparam name="T">The type of the attribute to set</typeparam>
        /// <param name="objectName">The name of the object to set</param>
        /// <param name="attributeName">the name of the attribute to set</param>
        /// <param name="temporaryValue">The temporary value</param>
        /// <returns>IDisposable handle that sets the values back</returns>
        private IDisposable SetTemporaryAttribute<T>(string objectName, string attributeName, T temporaryValue)
        {
            // The attribute's base-only value, read as a bool, decides how the override will be
            // undone.
            if(!this._chartWrapper.GetAttribute<bool>(objectName, GetFlags.GET_NO_FLAGS | GetFlags.GET_BASE_ONLY_VALUE, attributeName))
            {
                // When that check is false, the current value is captured first, so disposal
                // writes exactly that value back.
                var oldValue = this._chartWrapper.GetAttribute<T>(objectName, GetFlags.GET_NO_FLAGS, attributeName);
                this._chartWrapper.SetAttribute(objectName, SetFlags.SET_NO_FLAGS, attributeName, temporaryValue);
                return new DisposableHandle(() => this._chartWrapper.SetAttribute(objectName, SetFlags.SET_NO_FLAGS, attributeName, oldValue));
            }
            else
            {
                // When it is true, the temporary value is set the same way, but disposal writes 0
                // with the BaseOnlyValue flag instead of restoring a captured value.
                this._chartWrapper.SetAttribute(objectName, SetFlags.SET_NO_FLAGS, attributeName, temporaryValue);
                return new DisposableHandle(() => this._chartWrapper.SetAttribute(objectName, SetFlags.BaseOnlyValue, attributeName, 0));
            }
        }

        /// <inheritdoc/>
        public Task DownloadToExcelAsync(ChartProxy chart,
                                         ExcelDownloadMode mode,
                                         ExcelDownloadTarget target)
        {
            Contract.Requires(chart != null);

            LogUsageUtilities.TryLogAsJsonValue(LoggingConstants.UsageLogging, "DownloadToExcel", () =>
                                                                new
                                                                {
                                                                    FilDocumentInfo = chart.DocumentInfo.GuiFilePathInfo.ToString(),
                                                                    CreationProcedure = chart.ChartTypeBehaviorKey,
                                                                    DownloadMode = mode.ToString(),
                                                                    DownloadTarget = target.ToString()
                                                                });
            // The connect data is fetched asynchronously, and LaunchExcelConnect runs on the UI
            // thread only if that fetch ran to completion.
            var returnTask = this._coordinator.ContinueOnUI(chart.GetExcelConnectDataAsync(),
                                                  data => this.LaunchExcelConnect(data, mode, target),
                                                  TaskContinuationOptions.OnlyOnRanToCompletion);

            Contract.Ensures(returnTask != null);
            return returnTask;
        }

        /// <summary>
        /// Launches the excel connect with the appropriate mode and tickers.
        /// </summary>
        /// <param name="data">The <see cref="ExcelConnectData"/> for this chart</param>
        /// <param name="mode">The download mode</param>
        /// <param name="target">The download target</param>
        private void LaunchExcelConnect(ExcelConnectData data,
                                        ExcelDownloadMode mode,
                                        ExcelDownloadTarget target)
        {
            // The paths start empty so they are assigned before the try blocks. A failure at
            // either stage shows its message in a box and returns without launching.
            var tempXmlFile = string.Empty;
            var tempDataFile = string.Empty;
            var tempSeriesFile = string.Empty;
            try
            {
                // These are all hard-codes suggested by BelreVo
                tempXmlFile = Environment.ExpandEnvironmentVariables(@"%TEMP%\tmp_fdschart_ics.xml"); // tmp_fdschart.xml is used by the old viewer -- overwriting it messes things up
                tempDataFile = Environment.ExpandEnvironmentVariables(@"%TEMP%\tmp_fdschart_ics_data.xml");
                tempSeriesFile = Environment.ExpandEnvironmentVariables(@"%TEMP%\tmp_fdschart_ics_series.txt");
            }
            catch(Exception exception)
            {
                this._dialogService.LaunchMessageBox(exception.Message, MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }

            // The XML, the comparison series text and the chart's own data XML are written to the
            // three temp files; any failure here is reported and stops the export.
            try
            {
                // prepend the UTF8 header so ExcelConnect opens our XML properly
                var utf8XmlData = Encoding.UTF8.GetBytes("<?xml version=\"1.0\" encoding=\"UTF-8\"?>" + data.Xml);
                // The declaration is prepended to the data and round-tripped through UTF-8 bytes;
                // File.WriteAllText then writes the text as UTF-8 without a byte order mark.
                File.WriteAllText(tempXmlFile, Encoding.UTF8.GetString(utf8XmlData));
                File.WriteAllText(tempSeriesFile, data.CompSeries);
                // The chart wrapper writes the data file itself through its SaveXMLFile action.
                this._chartWrapper.ObjectAction<string>(string.Empty, ActionFlags.ACTION_NO_FLAGS, "SaveXMLFile", tempDataFile);
            }
            catch(Exception exception)
            {
                this._dialogService.LaunchMessageBox(exception.Message, MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }

            ExcelConnectMode? mList = null;

            // RawData and FetchCodes each map to two flags, one for each target; FetchFqlCodes
            // maps to a single flag whatever the target.
            if(mode == ExcelDownloadMode.RawData && target == ExcelDownloadTarget.SeparateWorksheets)
            {
                mList = ExcelConnectMode.RawDataSeparate;
            }
            else if(mode == ExcelDownloadMode.RawData && target == ExcelDownloadTarget.SingleWorksheet)
            {
                mList = ExcelConnectMode.RawDataSingle;
            }
            else if(mode == ExcelDownloadMode.FetchCodes && target == ExcelDownloadTarget.SeparateWorksheets)
            {
                mList = ExcelConnectMode.FdsCodesSeparate;
            }
            else if(mode == ExcelDownloadMode.FetchCodes && target == ExcelDownloadTarget.SingleWorksheet)
            {
                mList = ExcelConnectMode.FdsCodesSingle;
            }
            else if(mode == ExcelDownloadMode.FetchFqlCodes)
            {
                mList = ExcelConnectMode.FqlCodes;
            }

            // Any other pair of mode and target throws, and this happens after the temp files have
            // already been written.
            if(mList == null)
            {
                throw new InvalidOperationException($"ExcelConnect does not support a download mode of {mode} and target of {target}");
            }

            // Each ticker list is escaped with Uri.EscapeDataString, so a comma inside a list
            // becomes %2C and cannot be confused with the commas that separate the FLAG values.
            // FLAG3 carries the escaped XML file path. For example, RawData with SingleWorksheet
            // sends FLAG=2 followed by the two escaped ticker lists.
            var launchUrl = $"ec://excelconnect/?MODEL=FDSCHART&KEYWORD=FDSCHART&FLAG={(int)mList.Value},{Uri.EscapeDataString(data.BenchmarkTickers)},{Uri.EscapeDataString(data.ComparisonTickers)},&FLAG2=&FLAG3={Uri.EscapeDataString(tempXmlFile)}";

            // Longer URLs are refused, and the message is given the excess: a URL of 2100
            // characters reports 17.
            if(launchUrl.Length > 2083)
            {
                this._dialogService.LaunchMessageBox(string.Format(ExportingResources.TooManyTickersErrorMessage, launchUrl.Length - 2083),
                                                     MessageBoxButton.OK,
                    MessageBoxImage.Error);
                return;
            }

            // The URL is passed to Process.Start so the handler registered for its scheme can open
            // it.
            Process.Start(launchUrl);
        }

        /// <summary>
        /// Values sent in the FLAG parameter of the launch URL, cast to int when the URL is built.
        /// </summary>
        private enum ExcelConnectMode
        {
            RawDataSeparate = 0,
            RawDataSingle = 2,
            FdsCodesSeparate = 4,
            FdsCodesSingle = 6,
            FqlCodes = 8,
        }
    }
}
