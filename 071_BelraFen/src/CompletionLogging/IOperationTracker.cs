using System.Collections.Concurrent;

using BelreVo.Utilities.Atlas.Settings.CompletionLogging;

namespace BelraFen.CompletionLogging
{
    /// <summary>
    /// Captures the details of a start operation as defined by the
    /// <c>OperationStartParams</c> object and completes it at the end of
    /// the operation via the <c>OperationEndParams</c>.
    /// </summary>
    internal interface IOperationTracker
    {
        /// <summary>
        /// Record information about when a start operation happened
        /// </summary>
        /// <param name="operationInfo">
        /// The information describing the started operation
        /// </param>
        void Pending( string operationId, OperationStartParams operationInfo );

        /// <summary>
        /// Mark an operation as done.
        /// </summary>
        /// <param name="endArgs">
        /// The end operation details
        /// </param>
        void Completed( string operationId, OperationEndParams endArgs );
    }

}
