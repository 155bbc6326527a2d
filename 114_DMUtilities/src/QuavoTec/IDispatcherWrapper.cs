/*
 * Abstracts queuing an action on a dispatcher at a priority, optionally cancellable, returning a
 * Task.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Threading;

namespace QuavoTec
{
    public interface IDispatcherWrapper
    {
        Task InvokeAsync(Action action, DispatcherPriority priority, CancellationToken token = default);
    }
}
