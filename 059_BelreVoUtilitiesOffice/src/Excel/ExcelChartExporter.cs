using System;
using System.IO;
using System.IO.Abstractions;
using System.Threading.Tasks;

namespace BelreVo.Utilities.Office.Excel
{
    using Interop = Microsoft.Office.Interop.Excel;
    /// <summary>
    /// Exports an Excel chart
    /// </summary>
    public class ExcelChartExporter : Interfaces.IExcelChartExporter
    {
        /// <summary>
        /// The file is deleted this long after export. This leaves time for anything still holding
        /// the file to let go.
        /// </summary>
        private static readonly TimeSpan CleanupDelay = TimeSpan.FromSeconds(5);

        private readonly IFileSystem _fileSystem;
        private readonly Action<Action> _scheduleCleanup;

        /// <summary>
        /// Initializes a new instance of the <see cref="ExcelChartExporter"/> class.
        /// </summary>
        public ExcelChartExporter(IFileSystem fileSystem, Action<Action> scheduleCleanup = null)
        {
            _fileSystem = fileSystem ?? throw new ArgumentNullException(nameof(fileSystem));

            // The default runs cleanup on the thread pool after the delay, without being awaited.
            // Tests can pass an action that runs cleanup immediately.
            _scheduleCleanup = scheduleCleanup ?? ((Action action) =>
            {
                // fire and delete later
                Task.Run(async () =>
                {
                    await Task.Delay(CleanupDelay);
                    action();
                });
            });
        }

        /// <summary>
        /// Exports a chart to an image file then returns the bytes of that file
        /// </summary>
        /// <param name="chart">The chart to export</param>
        /// <param name="extension">The file extension of the image format</param>
        /// <returns>The bytes of the exported image file</returns>
        public byte[] ExportChartImageAsBytes(Interop.Chart chart, string extension)
        {
            if (chart == null)
            {
                throw new ArgumentNullException(nameof(chart));
            }

            if (string.IsNullOrWhiteSpace(extension))
            {
                throw new ArgumentException("extension is required", nameof(extension));
            }

            return ExportAsBytes(fileName => chart.Export(fileName), extension);
        }

        private byte[] ExportAsBytes(Action<string> export, string extension)
        {
            // A GUID in "N" form gives each export its own file name, for example 32 hex digits
            // plus ".png", so concurrent exports never collide. The extension is used as given, so
            // it must not include a leading dot.
            string tempFileName = Path.Combine(_fileSystem.Path.GetTempPath(), $"{Guid.NewGuid():N}.{extension}");
            try
            {
                export(tempFileName);
                return _fileSystem.File.ReadAllBytes(tempFileName);
            }
            finally
            {
                // Cleanup is scheduled even when the export or the read throws, so a partly
                // written file is removed too.
                _scheduleCleanup(() =>
                {
                    try
                    {
                        // The Exists check covers an export that failed before any file was
                        // created.
                        if (_fileSystem.File.Exists(tempFileName))
                        {
                            _fileSystem.File.Delete(tempFileName);
                        }
                    }
                    catch (Exception ex)
                    {
                        // Failures are logged instead of rethrown, because this runs off the
                        // caller's thread where an exception would go unobserved.
                        OfficeLogger.Error($"Failed to clean up exported temp file at '{tempFileName}'.", ex);
                    }
                });
            }
        }
    }
}
