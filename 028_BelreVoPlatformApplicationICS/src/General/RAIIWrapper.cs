/*
 * Runs one action at construction and another on each Dispose call, so a using block pairs setup
 * with teardown. If setup throws, no instance exists and teardown never runs.
 */
using System;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.General
{
    public class RAIIWrapper : IDisposable
    {
        private readonly Action _onDispose;

        public RAIIWrapper(Action onConstruction, Action onDispose)
        {
            Contract.Requires(null != onConstruction);
            Contract.Requires(null != onDispose);
            _onDispose = onDispose;
            onConstruction();
        }

        public void Dispose()
        {
            _onDispose();
        }
    }
}
