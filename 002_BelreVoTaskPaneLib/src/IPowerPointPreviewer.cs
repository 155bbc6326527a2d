/*
 * Contract for showing a PowerPoint output preview for an insert or an edit, clearing it, and
 * telling whether a preview is shown. It is disposable.
 */
using System;
using BelreVo.TaskPane.Lib.PowerPoint;

namespace BelreVo.TaskPane.Lib
{
    public interface IPowerPointPreviewer : IDisposable
    {
        void ShowInsertPreview(PowerPointOutputText output);

        void ShowEditPreview(PowerPointOutputText output, string guid, string previousTicker, string previousFormula, string previousFormat, string previousLayout);

        void ClearPreview();

        bool HasPreview { get; }
    }
}
