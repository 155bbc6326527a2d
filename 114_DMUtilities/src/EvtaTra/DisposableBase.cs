using System;
using System.Runtime.InteropServices;
using EvtaTra;
using EvtaTra.Utilities;

namespace EvtaTra
{
    /// <summary>
    /// This is a base class that can be inherited for classes that need to
    /// cleanup properly. It creates a very simple, powerful, testable pattern. 
    /// Derived classes override OnDispose, which wraps the call to OnDispose in
    /// a try/catch that logs any issues at dispose time. This avoids parent classes
    /// from having to remember to incorporate stuff in Disposable.
    /// </summary>
    [ComVisible(true)]
    [ProgId("EvtaTra.DisposableBase")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("126BA143-EDFB-4c71-9E46-EB05F3594332")]
    public abstract class DisposableBase : IDisposable
    {
        private bool _disposed;
        protected abstract void OnDispose();

        public void Dispose()
        {
            try
            {
                if (_disposed)
                {
                    return;
                }

                OnDispose();
                _disposed = true;
                GC.SuppressFinalize(this);
            }
            catch (Exception disposeX)
            {
                string className = "";
                try
                {
                    className = GetType().Name;
                }
                catch { }
                Logger.LogError("Error disposing class of type " + className, disposeX);
            }
        }

    }
}
