/*
 * Receives critical faults, as exceptions, from the code that detects them.
 */
using System;

namespace BelreVo.Platform.Application.ICS.Application
{
    internal interface IFaultListener
    {
        void SignalCriticalFault(Exception ex);
    }
}
