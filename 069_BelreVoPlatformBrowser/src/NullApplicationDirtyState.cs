/*
 * Dirty state that always reads false, ignores writes and never raises its change event.
 */
using System;

namespace BelreVo.Platform.Browser
{
    public class NullApplicationDirtyState : ApplicationDirtyState
    {
        public bool ApplicationDirty
        {
            get { return false; }
            set { }
        }

        public event Action DirtyStateChanged = () => { };
    }
}
