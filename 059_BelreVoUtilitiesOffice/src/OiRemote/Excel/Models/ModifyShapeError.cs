using Newtonsoft.Json;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// This represents an error for a shape modification attempt.
    /// </summary>
    public class ModifyShapeError
    {
        /// <summary>
        /// The error code.
        /// </summary>
        [JsonProperty("code")]
        public string Code { get; set; }

        /// <summary>
        /// The error message.
        /// </summary>
        [JsonProperty("message")]
        public string Message { get; set; }

        /// <summary>
        /// The context of the error.
        /// </summary>
        [JsonProperty("context")]
        public ModifyShape? Context { get; set; }

        /// <summary>
        /// Commmand constructor.
        /// </summary>
        /// <param name="code">The error code.</param>
        /// <param name="message">The error message.</param>
        /// <param name="context">The context of the error.</param>
        public ModifyShapeError(string code, string message, ModifyShape? context)
        {
            // Values are taken as given; context may be null, in which case it is still written as
            // a JSON null because no ignore rule is set.
            Code = code;
            Message = message;
            Context = context;
        }
    }
}
