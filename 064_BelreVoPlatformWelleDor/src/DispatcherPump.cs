using System.Windows.Threading;

namespace BelreVo.Platform.WelleDor
{
    /// <summary>
    /// A wrapper around DispatcherFrame that runs a nested message loop until stopped
    /// </summary>
    class DispatcherPump
    {
        private DispatcherFrame _dispatcherFrame;

        public void Run()
        {
            // Only one loop may run per pump at a time. A second Run before the first returns
            // throws.
            if (_dispatcherFrame != null)
            {
                throw new System.InvalidOperationException("Run called prior to stopping last instance");
            }
            // The true argument makes the frame exit when the dispatcher shuts down, so Run also
            // returns if the application exits.
            _dispatcherFrame = new DispatcherFrame(true);
            // this will retrieve a dispatcher or create one for current thread
            Dispatcher.PushFrame(_dispatcherFrame);
            // Reset after PushFrame returns, so the pump can run again.
            _dispatcherFrame = null;
        }

        public void Stop()
        {
            // Stop before Run, or after Run returns, does nothing.
            if (_dispatcherFrame != null)
            {
                _dispatcherFrame.Continue = false;
            }
        }
    }
}
