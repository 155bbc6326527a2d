using System;

namespace BelreVo.TaskPane.Lib
{
    /// <summary>
    /// Disposable, so an owner must dispose it in addition to calling Clear.
    /// </summary>
    public interface IExcelPreviewer : IDisposable
    {
        /// <summary>
        /// Indicates if the previewer can preview contents of a range, or requires an explicit output range to be specified.
        /// </summary>
        bool RequiresOutputRange { get; }

        void HighlightSelection(BelreVo.TaskPane.Lib.Excel.IExcelOutputRange range);

        void WarningHighlightSelection(BelreVo.TaskPane.Lib.Excel.IExcelOutputRange range);


        /// <summary>
        /// Takes the same range type as the highlight methods.
        /// </summary>
        bool PreviewContents(Excel.IExcelOutputRange range);

        void Clear();
    }
}
