namespace BelreVo.Utilities.Atlas.Settings.CompletionLogging
{
    /// <summary>
    /// This is the communication exposed for the process/product talking to whatever is completion processor/service
    /// thing is.
    /// </summary>
    public interface ICompletionClient
    {
        /// <summary>
        /// Start an operation for completion.
        /// </summary>
        /// <param name="serializedStartArgs">The serialized arguments to start the process</param>
        /// <returns>The ID of the operation</returns>
        string OperationStart(string serializedStartArgs);

        /// <summary>
        /// Ends an operation for completion logging.
        /// </summary>
        /// <param name="operationId">The ID of the operation to end</param>
        /// <param name="serializedEndArgs">The serialized ending arguments for the operation</param>
        void OperationEnd(string operationId, string serializedEndArgs);
    }
}
