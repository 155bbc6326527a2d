/*
 * Carries no data; raising the event is itself the whole signal.
 */
using System;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.RealTime;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.RealTime
{
    public class OneTimerTickCompletedEventArgs : EventArgs
    {
    }
}
