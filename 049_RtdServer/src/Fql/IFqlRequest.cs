/*
 * One pending FQL call that can be completed, canceled, and disposed.
 */
using System;

namespace RtdServer.Fql
{
    public interface IFqlRequest : IDisposable
    {
        bool Done { get; }
        bool Canceled { get; }
        void SetResult(IFqlResponse result);
    }
}
