using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.Service
{
    /// <summary>
    /// Fetches the startup payload. Used by startup only.
    /// </summary>
    public class FetchStartupPayload : IcsServiceRequest
    {
        #region Properties

        /// <summary>
        /// The TORVOZO third pipe function.
        /// </summary>
        public override string Function
        {
            // Name of the function invoked through the third pipe.
            get { return "FetchStartupPayload"; }
        }

        /// <inheritdoc/>
        /// <remarks>
        /// A dictionary with the argument CLIENT_VERSION.
        /// </remarks>
        public override IDictionary<string, string> Arguments
        {
            // A new dictionary is built on every access, so callers may change it freely.
            get
            {
                return new Dictionary<string, string>
                {
                    { "CLIENT_VERSION", "1.1" }
                };
            }
        }

        #endregion
    }
}
