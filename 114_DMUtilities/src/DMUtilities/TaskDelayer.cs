/*
 * Implements ITaskDelayer by forwarding each overload to Task.Delay; with a cancelled token the
 * task ends cancelled, and awaiting it throws TaskCanceledException.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using DMInterfaces;

namespace DMUtilities
{
    public class TaskDelayer : ITaskDelayer
    {
        public async Task Delay(int milliseconds)
        {
            await Task.Delay(milliseconds);
        }

        public async Task Delay(int milliseconds, CancellationToken cancellationToken)
        {
            await Task.Delay(milliseconds, cancellationToken);
        }

        public async Task Delay(TimeSpan timeSpan)
        {
            await Task.Delay(timeSpan);
        }

        public async Task Delay(TimeSpan timeSpan, CancellationToken cancellationToken)
        {
            await Task.Delay(timeSpan, cancellationToken);
        }
    }
}
