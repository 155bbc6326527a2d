/*
 * Copies the used content of a source workbook's active sheet into an already open output table,
 * timing each stage and reporting those timings as a usage metric. WriteExcelFileContent creates
 * one Renderer per file and calls Execute. Execute disables macros and runs open, clear formats,
 * render content, then close, so the source workbook is closed whether or not rendering succeeds.
 * Each stage writes its elapsed time into a shared PerformanceMetrics through a
 * LoggingTimerWithAction callback, and those metrics are logged in a finally block, so they are
 * reported even on failure or cancellation. The cancellation token is checked before each stage,
 * between clipboard pastes and on every column and row loop pass.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.OfficeProgressMeter;
using Microsoft.Office.Interop.Excel;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Application = Microsoft.Office.Interop.Excel.Application;

namespace BelreVo.LEO.CoiHook.CydaDex
{
    public static partial class ExcelFileOutputter
    {
        /// <summary>
        /// Renders File content to a file that is already open in editable mode.
        /// </summary>
        /// <param name="excelFilename"></param>
        /// <param name="table"></param>
        /// <param name="token"></param>
        public static void WriteExcelFileContent(string excelFilename, IProcessedTable table,
            CancellationToken token)
        {
            // GetFileName catches its own errors and returns an empty string, so these log lines
            // cannot fail before rendering starts; the error log below uses the full path instead.
            var fileName = GetFileName(excelFilename);
            Log.Info($"Process content from {fileName} - start");
            try
            {
                // A fresh Renderer holds the workbook handle, rendering choice and metrics for
                // this one file, and Execute does all of the work.
                var renderer = new Renderer(excelFilename, table, token);
                renderer.Execute();
            }
            catch (Exception e)
            {
                Log.Error($"Failed while processing {excelFilename}", e);
                // The bare throw keeps the original stack trace, so callers still see every
                // failure, including the OperationCanceledException raised by
                // ThrowIfCancellationRequested.
                throw;
            }
            finally
            {
                Log.Info($"Process content from {fileName} - end");
            }
        }

        // In case of failure in GetFileName() we should never break main process for it
        private static string GetFileName(string filename)
        {
            try
            {
                // The FileInfo constructor throws on a null, empty or malformed path, and those
                // cases fall into the catch; for a valid path ending in report.xlsx the result is
                // report.xlsx.
                return new FileInfo(filename).Name;
            }
            catch (Exception e)
            {
                Log.Debug($"Failed to get filename from '{filename ?? "null"}'", e);
                return string.Empty;
            }
        }

        /// <summary>
        /// Selects how RenderWsContent moves data: either Range.Copy with a destination, or a copy
        /// to the clipboard followed by PasteSpecial calls.
        /// </summary>
        public enum RenderImplChoice
        {
            RenderUsingCopyToRange,
            RenderUsingClipboard
        }

        /// <summary>
        /// A mutable bag of figures filled in by the timer callbacks as the stages run; any stage
        /// that never ran, for example after an early cancellation, keeps its default of 0.
        /// </summary>
        class PerformanceMetrics
        {
            public double OpenWorkbook;
            public double CloseWorkbook;
            public double ClearFormats;
            public double CopyData;
            public double ColumnWidths;
            public double RowHeights;
            public double WsContentRendering;
            public double WholeWorkbookProcess;
            public string ExcelFilename;
            public int NbRows;
            public int NbColumns;
            public double NbCells;
            public RenderImplChoice RenderingImplChoice;

            public PerformanceMetrics(string excelFilename, RenderImplChoice renderingChoice)
            {
                ExcelFilename = excelFilename;
                RenderingImplChoice = renderingChoice;
            }

            /// <summary>
            /// Serializes all figures to JSON, with StringEnumConverter so the rendering choice
            /// appears as its name rather than a number, and sends them as a single usage event;
            /// because this runs from a finally block, every exception is caught and logged so that
            /// metrics reporting cannot replace the exception that is already propagating.
            /// </summary>
            public void LogMetrics()
            {
                try
                {
                    var message = new Dictionary<string, object>
                    {
                        {"fileName", GetFileName(ExcelFilename)},
                        {"filePath", ExcelFilename},
                        {"nbRows", NbRows},
                        {"nbColumns", NbColumns},
                        {"nbCells", NbCells},
                        {"renderingImpl", RenderingImplChoice},
                        {"wholeWbProcess", WholeWorkbookProcess},
                        {"openWb", OpenWorkbook},
                        {"closeWb", CloseWorkbook},
                        {"clearFormats", ClearFormats},
                        {"wsContentRendering", WsContentRendering},
                        {"copyData", CopyData},
                        {"colWidths", ColumnWidths},
                        {"rowHeights", RowHeights}
                    };
                    // The whole JSON payload travels as one string value under a single key,
                    // prefixed with @JSON:.
                    var data = new Dictionary<string, string>
                    {
                        {"fdsreport", "@JSON:" + JsonConvert.SerializeObject(message, new StringEnumConverter())}
                    };
                    Log.Usage("Leo.AlvatecReportMetric.ExcelRendering", data);
                }
                catch (Exception e)
                {
                    Log.Info("Error while logging stats", e);
                }
            }
        }

        partial class Renderer
        {
            private IProcessedTable _table;
            private CancellationToken _token;
            private RenderImplChoice _renderingChoice;
            private string _excelFilename = "";
            private Workbook _wb;
            private Utilities.Office.Excel.ExcelApplication _excel;
            private PerformanceMetrics _performanceMetrics;

            public Renderer(string excelFilename, IProcessedTable table, CancellationToken token)
            {
                _excelFilename = excelFilename;
                _table = table;
                _token = token;
                // The rendering choice is read from settings once, when the Renderer is built, so
                // both the copy path and the reported metric use the same value for the whole run.
                _renderingChoice = Settings.ExcelToActiveRenderingImpl;
                _performanceMetrics = new PerformanceMetrics(_excelFilename, _renderingChoice);
            }

            // Public method for writing a segmented excel  "chunk".
            // It can be partial output. This is our main method to be called from the Excel output operation.
            public void Execute()
            {
                try
                {
                    // This timer covers the whole process, and the outer finally logs metrics on
                    // success, failure or cancellation.
                    using (new LoggingTimerWithAction($"ExcelRenderer: Rendering Excel workbook {GetFileName(_excelFilename)}", timing => { _performanceMetrics.WholeWorkbookProcess = timing; }))
                    {
                        // The wrapper is built from the Application that owns the destination
                        // cell, so the source workbook is opened in the same Excel instance that
                        // holds the output table.
                        _excel = new Utilities.Office.Excel.ExcelApplication(_table.TableBodyStartingCell.Application);
                        using (var disableMacros = new Utilities.Office.Excel.ExcelDisableMacros(_excel))
                        {
                            this.ProcessExcelFile();
                        }
                    }
                }
                finally
                {
                    // Not disabling event handling here to capture window closing events
                    _performanceMetrics.LogMetrics();
                }
            }

            // Open Excel and write content
            private void ProcessExcelFile()
            {
                try
                {
                    // Open must come first because the later stages read _wb; CloseWorkbook sits
                    // in finally so a failing or cancelled stage still closes the source workbook.
                    OpenWorkbook();
                    ClearFormats();
                    RenderWsContent();
                }
                finally
                {
                    CloseWorkbook();
                }
            }

            // Open a workbook
            private void OpenWorkbook()
            {
                // If cancellation stops the run here, _wb stays null and CloseWorkbook returns at
                // once.
                _token.ThrowIfCancellationRequested();

                using (new LoggingTimerWithAction("ExcelRenderer: OpenWorkbook", timing =>
                {
                    _performanceMetrics.OpenWorkbook = timing;
                }))
                {
                    // The second argument is UpdateLinks set to 0, so external references are not
                    // updated on open; every other optional argument is left as Type.Missing.
                    _wb = _excel.Workbooks.Open(_excelFilename, 0, Type.Missing, Type.Missing, Type.Missing, Type.Missing,
                        Type.Missing, 
                        Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing, Type.Missing,
                        Type.Missing);
                }
            }

            // Close the workbook
            private void CloseWorkbook()
            {
                using (new LoggingTimerWithAction("ExcelRenderer: CloseWorkbook", timing =>
                {
                    _performanceMetrics.CloseWorkbook = timing;
                }))
                {
                    // _wb is null when opening was never reached or threw, so there is nothing to
                    // close.
                    if (_wb == null)
                    {
                        return;
                    }

                    // Close errors are logged and swallowed, so they never replace an exception
                    // thrown by the rendering stages.
                    try
                    {
                        // Display alerts are suppressed so that closing raises no prompt; Excel
                        // events are disabled only when the setting asks for it.
                        using (new Utilities.Office.Excel.ExcelDisableDisplayAlerts(_excel))
                        using (new ConditionalExcelDisableEvents(_excel.OfficeApp as Application, Settings.DisableExcelEventsOnWbCloseForFdsReport))
                        {
                            // This line clears the clipboard
                            // Needed according to https://support.microsoft.com/en-us/kb/316889
                            // Fix for LEO-521725
                            Clipboard.Clear();
                            // SaveChanges is false, so the source workbook is closed without being
                            // saved.
                            _wb.Close(false, Type.Missing, Type.Missing);
                        }
                    }
                    catch (Exception exception)
                    {
                        Log.Error($"Failure while closing {_excelFilename}", exception);
                    }
                }
            }

            private void ClearFormats()
            {
                _token.ThrowIfCancellationRequested();

                // The timer name comes from reflection and reads ExcelRenderer: ClearFormats; only
                // the output range of the first table body entry is cleared.
                using (new LoggingTimerWithAction("ExcelRenderer: " + System.Reflection.MethodBase.GetCurrentMethod().Name, timing =>
                {
                    _performanceMetrics.ClearFormats = timing;
                }))
                {
                    // Clear formats before rendering data
                    _table.DataOutputInfo.TableBody[0].OutputRange.ClearFormats();
                }
            }

            private void RenderWsContent()
            {
                _token.ThrowIfCancellationRequested();
                using (new LoggingTimerWithAction("ExcelRenderer: RenderWsContent", timing =>
                {
                    _performanceMetrics.WsContentRendering = timing;
                }))
                {
                    // The content range always starts at A1 and ends at the sheet's last used
                    // cell; for example, a last cell of C10 gives 10 rows, 3 columns and 30 cells.
                    Worksheet activeWs = _wb.ActiveSheet;
                    Range startCell = activeWs.Range["A1"];
                    Range lastCell = activeWs.UsedRange.SpecialCells(XlCellType.xlCellTypeLastCell);
                    Range wsContentRange = activeWs.Range[startCell, lastCell];
                    _performanceMetrics.NbRows = wsContentRange.Rows.Count;
                    _performanceMetrics.NbColumns = wsContentRange.Columns.Count;
                    _performanceMetrics.NbCells = wsContentRange.Count;

                    // Any other enum value copies nothing, but row heights are still applied.
                    switch (_renderingChoice)
                    {
                        case RenderImplChoice.RenderUsingCopyToRange:
                            RenderUsingCopyToRange(wsContentRange);
                            break;
                        case RenderImplChoice.RenderUsingClipboard:
                            RenderUsingClipboard(wsContentRange);
                            break;
                    }
                    // Row heights are applied after either copy path, because neither path sets
                    // them.
                    ApplyRowHeights(wsContentRange);
                }
            }

            private void RenderUsingCopyToRange(Range wsContentRange)
            {
                // Copy the extracted content to the output Excel instance
                using (new LoggingTimerWithAction($"ExcelRenderer ({_renderingChoice}): Copy Data", timing =>
                {
                    _performanceMetrics.CopyData = timing;
                }))
                {
                    // Copy with a destination writes straight to the output cell without using the
                    // clipboard, and the pasted block takes the size of the source range.
                    wsContentRange.Copy(_table.TableBodyStartingCell);
                }

                using (new LoggingTimerWithAction($"ExcelRenderer ({_renderingChoice}): Apply Column widths", timing =>
                {
                    _performanceMetrics.ColumnWidths = timing;
                }))
                {
                    // Source column i maps to column refColumn + i in the starting row; for
                    // example, with a start cell at D5, the third source column maps to column F,
                    // row 5.
                    var iter = 0;
                    var refColumn = _table.TableBodyStartingCell.Column;
                    var refRow = _table.TableBodyStartingCell.Row;
                    foreach (Range col in wsContentRange.Columns)
                    {
                        _token.ThrowIfCancellationRequested();

                        Range outputCell = _table.TableBodyStartingCell.Worksheet.Cells[refRow, refColumn + iter];
                        // Setting ColumnWidth on a single cell sizes its whole column; the
                        // comparison skips writes when the width is already equal.
                        if(outputCell.ColumnWidth != col.ColumnWidth)
                        {
                            outputCell.ColumnWidth = col.ColumnWidth;
                        }
                        iter++;
                    }
                }
            }

            private void RenderUsingClipboard(Range wsContentRange)
            {
                using (new LoggingTimerWithAction($"ExcelRenderer ({_renderingChoice}): Copy Data", timing =>
                {
                    _performanceMetrics.CopyData = timing;
                }))
                {
                    // Copy without a destination puts the range on the clipboard, which
                    // CloseWorkbook clears later.
                    wsContentRange.Copy();
                    _token.ThrowIfCancellationRequested();
                    // Formulas and formats are pasted in separate steps, and the token is checked
                    // between the steps so that cancellation can stop after any one paste.
                    _table.TableBodyStartingCell.PasteSpecial(XlPasteType.xlPasteFormulas,
                        XlPasteSpecialOperation.xlPasteSpecialOperationNone, false);
                    _token.ThrowIfCancellationRequested();
                    _table.TableBodyStartingCell.PasteSpecial(XlPasteType.xlPasteFormats,
                        XlPasteSpecialOperation.xlPasteSpecialOperationNone, false);
                }

                using (new LoggingTimerWithAction($"ExcelRenderer ({_renderingChoice}): Apply Column widths", timing =>
                {
                    _performanceMetrics.ColumnWidths = timing;
                }))
                {
                    _token.ThrowIfCancellationRequested();
                    // This paste reuses the clipboard content from the Copy above, so it must run
                    // before anything else changes the clipboard.
                    _table.TableBodyStartingCell.PasteSpecial(XlPasteType.xlPasteColumnWidths,
                        XlPasteSpecialOperation.xlPasteSpecialOperationNone, false);
                }

            }

            // We do a stupid copy paste here to override performance killing setting of default height on ALL rows of the table
            // which we had previously set in AutoFormat operations to speed up the whole table generation process.
            private void ApplyRowHeights(Range wsContentRange)
            {
                using (new LoggingTimerWithAction("ExcelRenderer: ApplyRowHeights", timing =>
                {
                    _performanceMetrics.RowHeights = timing;
                }))
                {
                    // Source row i maps to row refRow + i in the starting column; setting
                    // RowHeight on one cell sizes the whole row, and equal heights are not
                    // rewritten.
                    var iter = 0;
                    var refColumn = _table.TableBodyStartingCell.Column;
                    var refRow = _table.TableBodyStartingCell.Row;
                    foreach (Range row in wsContentRange.Rows)
                    {
                        _token.ThrowIfCancellationRequested();

                        Range outputCell = _table.TableBodyStartingCell.Worksheet.Cells[refRow + iter, refColumn];
                        if (outputCell.RowHeight != row.RowHeight)
                        {
                            outputCell.RowHeight = row.RowHeight;
                        }
                        iter++;
                    }
                }
            }

            private partial class ConditionalExcelDisableEvents : IDisposable
            {
                /// <summary>
                /// This stays null when events were not to be disabled, and Dispose then does
                /// nothing.
                /// </summary>
                private readonly Utilities.Office.Excel.ExcelDisableEvents _excelDisableEvents;

                public ConditionalExcelDisableEvents(Application excelApp, bool disableEvents)
                {
                    if (disableEvents)
                    {
                        _excelDisableEvents = new Utilities.Office.Excel.ExcelDisableEvents(excelApp);
                    }
                }

                public void Dispose()
                {
                    // ReSharper disable once UseNullPropagation
                    if (_excelDisableEvents != null)
                    {
                        _excelDisableEvents.Dispose();
                    }
                }
            }
        }
    }
}
