/*
 * Cancelable closing arguments that also say whether the host has a save pending; the
 * parameterless constructor sets that to false.
 */
using System.ComponentModel;

namespace BelreVo.Platform.ApplicationInterface
{
    public class ClosingEventArgs : CancelEventArgs
    {
        public bool HostSavePending { get; private set; }

        public ClosingEventArgs(bool hostSavePending)
        {
            HostSavePending = hostSavePending;
        }

        public ClosingEventArgs()
        {
            HostSavePending = false;
        }
    }
}
