using BelreVo.Utilities.Atlas.Settings.CompletionLogging;

namespace BelraFen.CompletionLogging
{
    /// <summary>
    /// Handles the success or failure result of a completed operation
    /// </summary>
    internal interface ICompletionResultHandler
    {
        /// <summary>
        /// Both callbacks take the start parameters, so a result is reported against the operation
        /// as it was started.
        /// </summary>
        void Success( OperationStartParams operationStartInfo );
        void Failure( OperationStartParams operationStartInfo );
    }

}
