/*
 * Immutable error data: a category plus the original error's source and text, each set once
 * through a constructor. SharePointOnlineServiceException carries an instance in its Details
 * property.
 */
using Newtonsoft.Json;

namespace BelreVo.Office.Productivity.Core.DataService.Models
{
    public class ErrorDetails
    {
        public string ErrorCategory { get; }
        public OriginalErrorDetails OriginalError { get; }

        public ErrorDetails(string errorCategory, OriginalErrorDetails originalError)
        {
            ErrorCategory = errorCategory;
            OriginalError = originalError;
        }
    }

    public class OriginalErrorDetails
    {
        public string ErrorSource { get; }
        public string Error { get; }

        public OriginalErrorDetails(string errorSource, string error)
        {
            ErrorSource = errorSource;
            Error = error;
        }
    }
}
