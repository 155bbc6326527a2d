/*
 * StateHandler hands out a disposable scope from PushState; the dummy handler returns a
 * DummyStateInfo whose disposal does nothing, giving a no-op default.
 */
using System;

namespace EvtaTra.Utilities
{
    public abstract class StateHandler
    {
        public abstract IDisposable PushState();
    }
    public class DummyStateInfo : DisposableBase
    {
        protected override void OnDispose()
        {
        }
    }
    public class DummyStateHandler : StateHandler
    {
        public override IDisposable PushState()
        {
            return new DummyStateInfo();
        }
    }
}
