namespace BelreVo.Utilities.Atlas.Settings.CompletionLogging
{
    using System;

    /// <summary>
    /// Safely call a basic completion logger in a try-catch so that we never bubble errors up to the product
    /// </summary>
    public class SafeCompletionLogger : BasicCompletionLogger
    {
        /// <summary>
        /// Start an atlas completion log operation
        /// </summary>
        /// <param name="operationName">The name of the operation to start</param>
        /// <param name="parameters">Any parameters to that operation</param>
        /// <returns>An operation ID - or null if something went wrong</returns>
        public override string Start(string operationName, string parameters)
        {
            try
            {
                return base.Start(operationName, parameters);
            }
            catch (Exception ex)
            {
                // Exceptions are swallowed here. Callers must be ready to receive a null ID.
                Log.Warn("Error starting operation '" + operationName + "': " + ex.Message);
                return null;
            }
        }

        /// <summary>
        /// End an atlas completion operation
        /// </summary>
        /// <param name="operationId">The operation ID to end (returned by start)</param>
        /// <param name="serializedEndArgs">Any ending arguments</param>
        public override void End(string operationId, string serializedEndArgs = null)
        {
            try
            {
                // Failures only produce a warning, so a lost end is not visible to the product.
                base.End(operationId, serializedEndArgs);
            }
            catch (Exception ex)
            {
                Log.Warn("Error ending operation with ID '" + operationId + "': " + ex.Message);
            }
        }
    }
}
