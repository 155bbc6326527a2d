/*
 * Progress arguments for an export, reusing the XPS writing-progress type with a level, a number
 * and a percentage, and no user state.
 */
using System.Windows.Documents.Serialization;

namespace BelreVo.Platform.Application.ICS.Exporting
{
    public class ExportProgressChangedEventArgs : WritingProgressChangedEventArgs
    {
        public ExportProgressChangedEventArgs(WritingProgressChangeLevel writingLevel,
            int number, int progressPercentage)
            : base(writingLevel, number, progressPercentage, null)
        { }
    }
}
