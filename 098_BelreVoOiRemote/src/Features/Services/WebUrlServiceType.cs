namespace BelreVo.OiRemote.Features.Services
{
    /// <summary>
    /// A basic HTTP/HTTPS based URL
    /// </summary>
    public class WebUrlServiceType : ServiceType
    {
        /// <summary>
        /// Required by the browser setup; an empty BaseUrl logs an error and sets no URL.
        /// </summary>
        public string BaseUrl { get; set; }
        public string Path { get; set; }

        public override string Type => "weburl";
    }
}
