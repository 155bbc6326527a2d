using System;

namespace BelreVo.Platform.Application.ICS.Application.Services
{
    /// <summary>
    /// How saving one or more documents ended. A flags enum: saving several documents ORs their
    /// results, so Saved stands once any one of them was saved, and NotRequired (none) changes
    /// nothing.
    /// </summary>
    [Flags]
    public enum SaveOperationResult
    {
        NotRequired = 0,
        Saved = 1,
        NotSaved = 2,
        Canceled = 4
    }
}
