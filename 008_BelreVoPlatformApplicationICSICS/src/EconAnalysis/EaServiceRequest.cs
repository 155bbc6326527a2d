namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.EconAnalysis {
    /// <summary>
    /// Base for EAS requests. Each subclass decides what SerializeRequest puts in the body.
    /// </summary>
    public abstract class EaServiceRequest {
        public abstract string SerializeRequest();

        /// <summary>
        ///     Explicitly defines a RequestObject which will be used in request objects that will inherit from this.
        /// </summary>
        protected EaServiceRequest() {
            // Every subclass constructor shown overwrites this with POST. GET holds only for a
            // subclass that leaves it unchanged.
            HttpMethod = BelreVo.Interop.DataService.HttpMethod_t.kHttpMethodGet;
        }

        // The http method eg: POST, GET, PUT etc.
        public BelreVo.Interop.DataService.HttpMethod_t HttpMethod { get; protected set; }
        /// <summary>
        /// Relative endpoint path, such as "chart" or "fql/translateTo/fql".
        /// </summary>
        public string RestfulEndPoint { get; protected set; }
    }
}
