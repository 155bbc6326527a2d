/*
 * COM-visible getter that hands out one shared Rtd instance, tracked through a weak reference
 * under a lock. A new Rtd is created when none exists yet or the previous one has been
 * garbage-collected.
 */
namespace RtdServer
{
    using BelreVo.Interop.RtdServerGetter;
    using System;
    using System.Runtime.InteropServices;

    [ClassInterface(ClassInterfaceType.None)]
    [Guid("C41E68B8-0446-400A-846D-61225B73ABED")]
    [ComVisible(true)]
    internal class RtdServerHolder : IRtdServerGetter
    {
        private static readonly Object RtdLock = new Object();
        private static WeakReference _weakReferenceToRtdServer;

        public Object GetRtdServer()
        {
            lock (RtdLock)
            {
                Object rtdObject = _weakReferenceToRtdServer == null ? null : _weakReferenceToRtdServer.Target;
                if (rtdObject == null)
                {
                    rtdObject = new Rtd();
                    _weakReferenceToRtdServer = new WeakReference(rtdObject);
                }

                return rtdObject;
            }
        }
    }
}
