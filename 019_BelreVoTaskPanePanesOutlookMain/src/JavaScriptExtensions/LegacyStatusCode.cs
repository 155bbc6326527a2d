/*
 * Lists legacy status codes whose numbers follow HTTP status codes.
 */
namespace BelreVo.TaskPane.Panes.OutlookMain.JavaScriptExtensions
{
    // Error codes consistent with web headers.
    public enum LegacyStatusCode
    {
        /// <summary>
        /// Explicit values let codes cast to and from integers.
        /// </summary>
        OK = 200,
        BadRequest = 400,
        MethodNotFound = 404,
        PerConditionFailed = 412,
        IamATeaPot = 419,
        InternalError = 500,
        NotImplemented = 501,
        CurrentlyUnavailable = 503
    }
}
