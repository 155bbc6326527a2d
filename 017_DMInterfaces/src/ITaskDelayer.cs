using System;
using System.Threading.Tasks;

namespace DMInterfaces
{
    /// <summary>
    /// A service interface to delay tasks.
    /// </summary>
    public interface ITaskDelayer
    {
        /// <summary> 
        /// Creates a task that will complete after the specified time. 
        /// </summary> 
        /// <param name="milliseconds">The number of milliseconds to wait before completing the returned task, or -1 to wait indefinitely.</param>
        /// <returns>(PortableLibrary) A task that represents time delay. </returns>
        Task Delay(int milliseconds);

        /// <summary> 
        /// Creates a task that will complete after a specified time interval and can be cancelled. 
        /// </summary> 
        /// <param name="milliseconds">The number of milliseconds to wait before completing the returned task, or -1 to wait indefinitely.</param>
        /// <param name="cancellationToken">A cancellation token to monitor for cancellation requests.</param>
        /// <returns>(PortableLibrary) A task that represents time delay. </returns>
        Task Delay(int milliseconds, System.Threading.CancellationToken cancellationToken);

        /// <summary> 
        /// Creates a task that will complete after a specified time interval and can be cancelled. 
        /// </summary> 
        /// <param name="timeSpan">The time span to wait before completing the returned task, or TimeSpan.FromMilliseconds(-1) to wait indefinitely.</param>
        /// <returns>(PortableLibrary) A task that represents time delay.</returns>
        Task Delay(TimeSpan timeSpan);

        /// <summary> 
        /// Creates a task that will complete after a specified time interval and can be cancelled. 
        /// </summary> 
        /// <param name="cancellationToken">A cancellation token to monitor for cancellation requests.</param>
        /// <param name="timeSpan">The time span to wait before completing the returned task, or TimeSpan.FromMilliseconds(-1) to wait indefinitely.</param>
        /// <returns>(PortableLibrary) A task that represents time delay.</returns>
        Task Delay(TimeSpan timeSpan, System.Threading.CancellationToken cancellationToken);
    }
}
