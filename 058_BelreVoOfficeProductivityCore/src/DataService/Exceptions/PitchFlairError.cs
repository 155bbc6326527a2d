/*
 * Plain data classes for an error payload: an outer object wraps details holding a message, a
 * user-facing message and input errors. PitchFlairServiceException reads the user message and
 * input errors from it.
 */
using System.Collections.Generic;

namespace BelreVo.Office.Productivity.Core.DataService.Exceptions
{
    public class PitchFlairError
    {
        public PitchFlairErrorDetails Error { get; set; }
    }

    public class PitchFlairErrorDetails
    {
        public string Message { get; set; }
        public string UserMessage { get; set; }
        /// <summary>
        /// Starts as an empty list, though the setter can still replace it with null.
        /// </summary>
        public List<PitchFlairErrorInputError> InputErrors { get; set; } = new List<PitchFlairErrorInputError>();
    }

    public class PitchFlairErrorInputError
    {
        public string Message { get; set; }
        public string Code { get; set; }
    }
}
