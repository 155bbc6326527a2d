using System;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Threading;
using QuavoTec;

namespace DMUtilities
{
    /// <summary>
    /// A dispatcher wrapper for providing a mockable entrypoint for <see cref="Dispatcher"/>.
    /// </summary>
    public class DispatcherWrapper : IDispatcherWrapper
    {
        /// <summary>
        /// Held as a factory so the dispatcher is looked up on each call rather than fixed when the
        /// wrapper is built.
        /// </summary>
        private readonly Func<Dispatcher> _getDispatcher;

        /// <summary>
        /// Create a new instance of <see cref="DispatcherWrapper"/>.
        /// </summary>
        /// <param name="getDispatcher">The function to create a <see cref="Dispatcher"/>.</param>
        public DispatcherWrapper(Func<Dispatcher> getDispatcher)
        {
            _getDispatcher = getDispatcher;
        }

        /// <summary>
        /// Call the Dispatcher.InvokeAsync method and return the <see cref="Task"/> object.
        /// </summary>
        /// <param name="action">The Action that should be invoked.</param>
        /// <param name="priority">The priority for the action to be invoked.</param>
        /// <param name="token">For cancelling the operation.</param>
        /// <returns>The <see cref="Task"/>.</returns>
        /// <remarks>
        /// For convenience, the InvokeAsync method returns a <see cref="DispatcherOperation"/>, not a <see cref="Task"/>,
        /// and so our local task implementation may return the task member of the <see cref="DispatcherOperation"/> class.
        /// </remarks>
        public Task InvokeAsync(Action action, DispatcherPriority priority, CancellationToken token = default)
        {
            // A token that is already cancelled, or cancelled before the action runs, ends the
            // returned task as cancelled.
            return _getDispatcher().InvokeAsync(action, priority, token).Task;
        }
    }
}
