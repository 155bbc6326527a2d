/*
 * Event arguments carrying a single non-null IntradayRequest, which handlers read through the
 * readonly Request field.
 */
using System;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday
{
    public class IntradayCancellationEventArgs : EventArgs
    {
        public readonly IntradayRequest Request;
        public IntradayCancellationEventArgs(IntradayRequest ir)
        {
            Contract.Requires(ir != null);
            Request = ir;
        }
    }
}
