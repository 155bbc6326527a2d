/*
 * Progress arguments for printing that turn the writer's per-page report into a document-level
 * one. Create keeps the page number, relabels the level as document writing progress, and derives
 * the percentage from that number and the total page count.
 */
using System.Windows.Documents.Serialization;
using BelreVo.Platform.Application.ICS.General;

namespace BelreVo.Platform.Application.ICS.Printing
{
    public class PrintProgressChangedEventArgs : WritingProgressChangedEventArgs
    {
        private PrintProgressChangedEventArgs(WritingProgressChangeLevel writingLevel, int number, int progressPercentage)
            : base(writingLevel, number, progressPercentage, null)
        { }

        public static PrintProgressChangedEventArgs Create(WritingProgressChangedEventArgs args, int totalPageCount)
        {
            var progressPercentage = Util.CalculateProgressPercentage(args.Number, totalPageCount);
            return new PrintProgressChangedEventArgs(WritingProgressChangeLevel.FixedDocumentWritingProgress, args.Number, progressPercentage);
        }
    }
}
