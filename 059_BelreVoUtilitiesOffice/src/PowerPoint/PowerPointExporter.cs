/*
 * Every public export goes through ExportAsBytes. It builds a unique temp path, runs the given
 * PowerPoint export against it and reads the file back. It always schedules deletion, whether or
 * not the export succeeded. Cleanup runs through an injectable scheduler; the default is a
 * background task that waits five seconds before deleting. Exporting a slide range saves a copy of
 * the whole presentation, reopens it, deletes the slides outside the range and saves over the
 * copy.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Abstractions;
using System.Threading.Tasks;
using BelreVo.Utilities.Office.PowerPoint.Interfaces;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;
namespace BelreVo.Utilities.Office.PowerPoint
{
    /// <summary>
    /// Exports PowerPoint slides and presentations to byte arrays that can be stored by the host application.
    ///
    /// Temporary exports live briefly on disk because PowerPoint.Export and SaveCopyAs operate on file paths.
    /// </summary>
    public class PowerPointExporter : IPowerPointExporter
    {
        /// <summary>
        /// Used only by the default cleanup scheduler.
        /// </summary>
        private static readonly TimeSpan CleanupDelay = TimeSpan.FromSeconds(5);
        private readonly IFileSystem _fileSystem;
        private readonly Action<Action> _scheduleCleanup;

        public PowerPointExporter(IFileSystem fileSystem, Action<Action> scheduleCleanup = null)
        {
            _fileSystem = fileSystem ?? throw new ArgumentNullException(nameof(fileSystem));
            // The default scheduler starts a task that is not awaited, so returning the bytes does
            // not wait for deletion.
            _scheduleCleanup = scheduleCleanup ?? (action => Task.Run(async () =>
            {
                await Task.Delay(CleanupDelay);
                action();
            }));
        }

        /// <inheritdoc />
        public byte[] ExportSlideAsBytes(Slide slide)
        {
            if (slide == null) throw new ArgumentNullException(nameof(slide));

            return ExportAsBytes(fileName => ((_Slide)slide).Export(fileName, "pptx"));
        }

        /// <inheritdoc />
        public byte[] ExportSlidesAsBytes(SlideRange slides)
        {
            if (slides == null) throw new ArgumentNullException(nameof(slides));
            // An empty range is refused because slides[1] is read below to find the parent
            // presentation.
            if (slides.Count == 0) throw new ArgumentException("Slide range must contain at least one slide.", nameof(slides));

            return ExportAsBytes(fileName =>
            {
                // Slide collections here are 1-based; the first slide's Parent is the presentation
                // being exported.
                var sourcePresentation = (_Presentation)(Presentation)slides[1].Parent;
                sourcePresentation.SaveCopyAs(
                    fileName,
                    PpSaveAsFileType.ppSaveAsOpenXMLPresentation,
                    MsoTriState.msoTriStateMixed);

                // The copy keeps the original slide order, so SlideIndex values from the original
                // range match slides in the copy.
                var slideIndexes = GetSlideIndexes(slides);
                // Opened read-write, untitled and without a window, so the slides can be deleted
                // unseen.
                var exportedPresentation = sourcePresentation.Application.Presentations.Open(
                    fileName,
                    MsoTriState.msoFalse,
                    MsoTriState.msoTrue,
                    MsoTriState.msoFalse);

                try
                {
                    // The loop runs backwards because deleting a slide shifts only later slides.
                    // With five slides, keeping {2,4} deletes 5, 3 and 1.
                    for (var i = exportedPresentation.Slides.Count; i >= 1; i--)
                    {
                        if (slideIndexes.Contains(exportedPresentation.Slides[i].SlideIndex))
                            continue;
                        exportedPresentation.Slides[i].Delete();
                    }

                    ((_Presentation)exportedPresentation).SaveAs(
                        fileName,
                        PpSaveAsFileType.ppSaveAsOpenXMLPresentation,
                        MsoTriState.msoTriStateMixed);
                }
                finally
                {
                    // Closed in finally, so the copy does not stay open if deleting or saving
                    // fails.
                    exportedPresentation.Close();
                }
            });
        }

        /// <inheritdoc />
        public byte[] ExportPresentationAsBytes(Presentation presentation)
        {
            if (presentation == null) throw new ArgumentNullException(nameof(presentation));

            return ExportAsBytes(fileName => ((_Presentation)presentation).SaveCopyAs(
                fileName,
                PpSaveAsFileType.ppSaveAsOpenXMLPresentation,
                MsoTriState.msoTriStateMixed));
        }

        /// <inheritdoc />
        public byte[] ExportSlideImageAsBytes(Slide slide, int scaleWidth = 0, int scaleHeight = 0)
        {
            return ExportAsBytes(fileName => ((_Slide) slide).Export(fileName, "png", scaleWidth, scaleHeight));
        }

        private byte[] ExportAsBytes(Action<string> export)
        {
            // The "N" GUID format gives 32 hex digits without hyphens, so each call gets its own
            // file name.
            var tempFileName = _fileSystem.Path.Combine(
                _fileSystem.Path.GetTempPath(),
                $"{Guid.NewGuid():N}.pptx");
            try
            {
                export(tempFileName);
                return _fileSystem.File.ReadAllBytes(tempFileName);
            }
            finally
            {
                // Scheduled in finally, so a failed export still gets cleanup; the Exists check
                // covers exports that never wrote the file.
                _scheduleCleanup(() =>
                {
                    try
                    {
                        if (_fileSystem.File.Exists(tempFileName))
                            _fileSystem.File.Delete(tempFileName);
                    }
                    catch (Exception cleanupException)
                    {
                        // Cleanup errors are logged and not rethrown, since by default the cleanup
                        // runs on a background task.
                        OfficeLogger.Error(
                            $"Failed to clean up exported temp file at '{tempFileName}'.",
                            cleanupException);
                    }
                });
            }
        }

        /// <summary>
        /// A HashSet gives fast lookups during the per-slide check in the deletion loop.
        /// </summary>
        private static HashSet<int> GetSlideIndexes(SlideRange slides)
        {
            var slideIndexes = new HashSet<int>();
            foreach (Slide slide in slides)
                slideIndexes.Add(slide.SlideIndex);
            return slideIndexes;
        }
    }
}
