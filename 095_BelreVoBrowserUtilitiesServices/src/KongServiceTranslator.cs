using BelreVo.Interop.DataService;
using BelreVo.Utilities.Atlas;

namespace BelreVo.BrowserUtilities.Services
{
    /// <summary>
    /// A KongServiceTranslator translates a cominterop facade name for a service into its currently-known Kong API name.
    /// If the service has no known name in Kong (or, it's non-existant), returns an empty string.
    /// <para>example:</para>
    /// <para>KongServiceTranslator translator = new KongServiceTranslator();</para>
    /// <para>string url = translator.UrlFromService("snap:facts");</para>
    /// </summary>
    public class KongServiceTranslator
    {
        /// <summary>
        /// Kept for the object's lifetime. The one-argument constructor does not check it for null,
        /// so a null broker fails only when UrlFromService runs.
        /// </summary>
        private readonly IServiceBroker _serviceBroker;

        /// <summary>
        /// KongServiceTranslator "Translate" named COM Interop services to Kong API URLs.
        /// </summary>
        /// <remarks>
        /// This is a basic adapter to the BelreVoServiceBroker COM Interop facade, which returns the latest known
        /// Kong service URL for a given service name.
        /// </remarks>
        public KongServiceTranslator() : this(new ServiceBrokerClass()) { }
        
        public KongServiceTranslator(IServiceBroker serviceBroker)
        {
            _serviceBroker = serviceBroker;
        }

        /// <summary>
        /// Takes in a service name as contained in the 'allowedServices' param within our index.html
        /// Services will look like: prices:quotes or prices:real-time/wapi
        /// Our data files won't contain leading slashes so it will just end up being the whole string.
        /// </summary>
        /// <returns>Service URL containing this service</returns>
        public string UrlFromService(string service)
        {
            // Passing an empty service will yield us an empty string
            if (string.IsNullOrEmpty(service))
            {
                Log.Debug("KongServiceTranslator.UrlFromService: passed in service is null or empty, returning empty string");
                // Returns before the broker is called, so an empty or null name never reaches it.
                return "";
            }

            // AppCentric cannot handle trailing slash (probably due to their index file and treating everything after # as a URL, meaning
            // they take the trailing slash as a redirect to the dir with index.html
            service = service?.Trim('/');
            
            // The trimmed name is what reaches the broker, so "prices:quotes/" and
            // "/prices:quotes" both look up "prices:quotes". A null or empty result from the
            // broker becomes "" on the way out.
            string result = _serviceBroker.Url(service);

            // Logs the trimmed name together with the raw broker result. The result may be null
            // here.
            Log.Debug("KongServiceTranslator.UrlFromService: " + service + " -> " + result);
            
            // Result is allowed to be null, so we'll sanitize this on the way out.
            return result?.ToString() ?? "";
        }
    }
}
