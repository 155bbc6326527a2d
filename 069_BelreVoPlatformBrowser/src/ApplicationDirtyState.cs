/*
 * Exposes a read-write dirty flag and an event for its changes.
 */
using System;

namespace BelreVo.Platform.Browser
{
    public interface ApplicationDirtyState
    {
        event Action DirtyStateChanged;

        bool ApplicationDirty { get; set; }
    }
}
