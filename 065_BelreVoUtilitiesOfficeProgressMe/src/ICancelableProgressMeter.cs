/*
 * Extends IProgressMeter with an event raised when the user cancels.
 */
using System;
using BelreVo.Interop.OfficeProgressMeter;

namespace BelreVo.Utilities.OfficeProgressMeter
{
    public interface ICancelableProgressMeter : IProgressMeter
    {
        event EventHandler<EventArgs> OnCancelled;
    }
}
