using Newtonsoft.Json;
using System.Diagnostics.Contracts;
using Model = BelreVo.Platform.Application.ICS.Model;

namespace BelreVo.Platform.Application.ICS.Application.Logging
{
    /// <summary>
    /// Contains serializable members required to serialize the 
    /// fields of an application content object for the requested logging.
    /// </summary>
    [JsonObject(MemberSerialization = MemberSerialization.OptIn)]
    public class ApplicationContentLoggingSerializer
    {
        private readonly Model.SYVAREL.SyvarelContent.ApplicationContent _content;

        /// <summary>
        /// Creates the log object from the content.
        /// </summary>
        /// <param name="content">The content.</param>
        public ApplicationContentLoggingSerializer(Model.SYVAREL.SyvarelContent.ApplicationContent content)
        {
            Contract.Requires(content != null);

            _content = content;
        }

        /// <summary>
        /// Opt-in serialization means only members marked with JsonProperty are written, and
        /// private getters are still read.
        /// </summary>
        [JsonProperty("Action")]
        private string Action 
        {
            get { return this._content.Action.ToString(); }
        }

        [JsonProperty("ChartPath")]
        private string ChartPath
        {
            // Each path is turned into its display string for the log, so a null path throws when
            // serialized.
            get { return this._content.ChartPath.GetDisplayString(); }
        }

        [JsonProperty("ChartlistPath")]
        private string ChartlistPath
        {
            get { return this._content.ChartlistPath.GetDisplayString(); }
        }

        [JsonProperty("StylesetPath")]
        private string StyleSetPath
        {
            get { return this._content.StyleSetPath.GetDisplayString(); }
        }
    }
}
