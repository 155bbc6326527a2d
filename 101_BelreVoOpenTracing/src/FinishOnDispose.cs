/*
 * Wraps a span so that a using block finishes it when the block ends; each Dispose call calls
 * Finish on the span.
 */
using System;
using OpenTracing;

namespace BelreVo.OpenTracing
{
    public class FinishOnDispose: IDisposable
    {
        public ISpan Span { get; }

        public FinishOnDispose(ISpan span)
        {
            Span = span;
        }

        public void Dispose()
        {
            Span.Finish();
        }
    }
}
