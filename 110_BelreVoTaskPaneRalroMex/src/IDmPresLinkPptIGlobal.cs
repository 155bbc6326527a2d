/*
 * Declares two Pitchly operations: building a control view model and requesting a PowerPoint
 * placeholder through a callback.
 */
using System;

using DMInterfaces.Pitchly;

namespace BelreVo.TaskPane.RalroMex
{
    public interface IDmPresLinkPptIGlobal
    {
        IPitchlyViewModel CreatePitchlyControlViewModel();

        void GetPlaceholderToPitchlyExport(Action<DMInterfaces.Pitchbook.IPowerPointShapeInfo> placeholderSelectedHandler);
    }
}
