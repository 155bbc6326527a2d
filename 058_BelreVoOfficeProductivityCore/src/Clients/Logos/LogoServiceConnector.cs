/*
 * Searches the logos data service for logos that match a text query and, when asked, downloads
 * each match's image at a requested size. SearchForLogos waits a short throttle delay and builds a
 * search request. It sends the request through ExecuteRequestWithTimeout, which links the caller's
 * token to a 10-second timeout and calls ExecuteRequest to turn status codes into exceptions. The
 * JSON body becomes LogoResult objects, and GetLogoImage then fills their LogoImage one at a time.
 * The executor and the ExecuteAsync delegate are set once in the constructor and shared by every
 * request.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Media.Imaging;
using EvtaTra.Utilities;
using DMUtilities;
using BelreVo.Interop.DataService;
using BelreVo.Office.Productivity.Core.DataService.Exceptions;
using Newtonsoft.Json;

namespace BelreVo.Office.Productivity.Core.Clients.Logos
{
    public class LogoServiceConnector : ILogoServiceConnector
    {
        /// <summary>
        /// The timeout applies to each request separately, so a search that returns five results
        /// can take up to six 10 000 ms windows in all.
        /// </summary>
        public const int DefaultTimeoutMS = 10000;

        /// <summary>
        /// This delay in milliseconds runs before every non-empty search; a token cancelled during
        /// it stops the search before any request is sent.
        /// </summary>
        private const int ThrottleRateMS = 75;
        private const string LogoServiceName = "logos";
        private const string SearchResourceLocation = "/v2/search";
        /// <summary>
        /// This is the signature of the call that sends a request; the internal constructor lets
        /// another implementation replace ExecutorExtensions.ExecuteAsync.
        /// </summary>
        internal delegate Task<IResponse> ExecuteAsyncDelegate(IExecutor executor, IRequest request, CancellationToken token);

        private IExecutor Executor { get; }

        /// <summary>
        /// Uses a new ExecutorClass and, through the chained constructor,
        /// ExecutorExtensions.ExecuteAsync as the send method.
        /// </summary>
        public LogoServiceConnector() : this(new ExecutorClass())
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="LogoServiceConnector" /> class.
        /// This constructor is useful for overriding <see cref="DMUtilities.ExecutorExtensions.ExecuteAsync" />.
        /// </summary>
        /// <param name="executor">DataService executor implementation.</param>
        /// <param name="executeAsync">Method used to execute <see cref="IExecutor.CreateRequest" /></param>
        internal LogoServiceConnector(IExecutor executor, ExecuteAsyncDelegate executeAsync)
        {            
            Executor = executor;
            ExecuteAsync = executeAsync;
        }
        
        internal LogoServiceConnector(IExecutor executor) : this(executor, DMUtilities.ExecutorExtensions.ExecuteAsync)
        {
        }

        private ExecuteAsyncDelegate ExecuteAsync { get; set; }

        /// <summary>
        /// Search results are deserialized into this type. Each setter raises PropertyChanged with
        /// its property's name, so a bound view sees LogoImage change when the image arrives after
        /// the search.
        /// </summary>
        public class LogoResult : ILogoResult, INotifyPropertyChanged
        {
            private string _id;
            private string _name;
            private string _logo;
            private string _website;
            private BitmapImage _logoImage;

            /// <summary>
            /// The LogoId.
            /// </summary>
            public string Id
            {
                get { return _id; }
                set 
                { 
                    _id = value;
                    NotifyPropertyChanged("Id");
                }
            }

            /// <inheritdoc />
            public string Name
            {
                get { return _name; }
                set
                {
                    _name = value;
                    NotifyPropertyChanged("Name");
                }
            }

            /// <summary>
            /// This is the path with which the logo image is retrieved from the Logo service.
            /// e.g /v2/logos/&lt;id&gt;/image
            /// </summary>
            public string Logo
            {
                get { return _logo; }
                set
                {
                    _logo = value;
                    NotifyPropertyChanged("Logo");
                }
            }

            /// <summary>
            /// The domain of the logo i.e. microsoft.com
            /// </summary>
            public string Website
            {
                get { return _website; }
                set
                {
                    _website = value;
                    NotifyPropertyChanged("Website");
                }
            }

            public BitmapImage LogoImage
            {
                get
                {
                    return _logoImage;
                }
                set
                {
                    _logoImage = value;
                    NotifyPropertyChanged("LogoImage");
                }
            }

            public event PropertyChangedEventHandler PropertyChanged;

            /// <summary>
            /// Every setter passes the name explicitly, so the CallerMemberName default is not used
            /// here.
            /// </summary>
            private void NotifyPropertyChanged([CallerMemberName] string propertyName = "")
            {
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        /// <inheritdoc />
        public CancellationTokenSource CreateLinkedTokenSource(CancellationToken token)
        {
            // When the internal test property below is set, it is returned instead of a source
            // linked to the token, and the caller's using block disposes it.
            return TestCreateLinkedTokenSource ?? CancellationTokenSource.CreateLinkedTokenSource(token);
        }

        internal CancellationTokenSource TestCreateLinkedTokenSource { get; set; }

        /// <inheritdoc />
        public async Task<IList<ILogoResult>> SearchForLogos(string query, int imageSize, CancellationToken token)
        {
            // A null, empty or whitespace query returns an empty list without waiting or
            // contacting the service.
            if (string.IsNullOrWhiteSpace(query))
            {
                return new List<ILogoResult>();
            }

            await Task.Delay(ThrottleRateMS, token);
            // Task.Delay throws if cancelled during the delay; this line also catches a
            // cancellation that lands just as the delay completes.
            token.ThrowIfCancellationRequested();

            var searchRequest = CreateSearchRequest(query);
            var response = await ExecuteRequestWithTimeout(searchRequest, token, "Search timed out");
            var logoResponse = GetLogoResultsFromResponse(response);

            // We want the search results regardless of your logo request. If your image size is 0 or lower
            // we refrain from fetching it.
            if (imageSize < 0 || imageSize == 0) return logoResponse;

            // Images are fetched one at a time in result order; once the token is cancelled, the
            // remaining results are returned without an image fetch.
            foreach (var result in logoResponse)
            {
                // The user moved onto another request and our search results are incorrect.
                if (token.IsCancellationRequested) break;
                
                try
                {
                    var logoData = await GetLogoImage(result, imageSize, token);
                    // ImageUtilities turns the raw bytes into a BitmapImage; a failure there falls
                    // to the general catch below and is only logged.
                    result.LogoImage = ImageUtilities.RenderDataAsBitmapImage(logoData);
                }
                catch (OperationCanceledException)
                {
                    // On cancellation we want to grab the search results but perform the rest on best effort basis
                }
                catch (ObjectDisposedException)
                {
                    // On cancellation we want to grab the search results but perform the rest on best effort basis
                }
                catch (NoContentException)
                {
                    // ExecuteRequest raises NoContentException for a 204 reply, so this result
                    // ends with a null image instead of failing the search.
                    result.LogoImage = null;
                }
                catch (Exception ex)
                {
                    // Any other exception is logged, and the loop moves on to the next result.
                    Logger.LogError("Image retrieval failed : ", ex);
                }
            }
            
            // Once the search itself has succeeded, the list is returned even if some or all image
            // fetches failed or were skipped.
            return logoResponse;
        }

        internal IRequest CreateSearchRequest(string query)
        {
            // Builds a GET to /v2/search on the logos service, with the query and a result limit
            // of 5 as URI parameters and resync turned off.
            IRequest request = Executor.CreateRequest(LogoServiceName, SearchResourceLocation);
            request.SetParameter(ParameterType_t.paramURI, "query", query);
            request.SetParameter(ParameterType_t.paramURI, "resultLimit", "5");
            request.HttpMethod = HttpMethod_t.httpGet;
            request.SetAllowResync(false);
            return request;
        }

        internal IRequest CreateLogoImageRequest(ILogoResult logoResult, int size)
        {
            // Size and filterAspectRatios are appended to the result's Logo path as written; for
            // Logo "/v2/logos/x/image" and size 64 the location is
            // "/v2/logos/x/image&size=64&filterAspectRatios=false".
            IRequest request = Executor.CreateRequest(LogoServiceName, $"{logoResult.Logo}&size={size}&filterAspectRatios=false");
            request.HttpMethod = HttpMethod_t.httpGet;
            return request;
        }

        /// <summary>
        /// JSON.NET needs the concrete LogoResult type to construct objects, so the results are
        /// deserialized as LogoResult and then copied into a list typed by the interface.
        /// </summary>
        internal IList<ILogoResult> GetLogoResultsFromResponse(IResponse response)
        {
            // force explicit casting to interfaces
            return new List<ILogoResult>(JsonConvert.DeserializeObject<IList<LogoResult>>(response.DataAsString));
        }

        /// <inheritdoc />
        public async Task<byte[]> GetLogoImage(ILogoResult result, int size, CancellationToken token)
        {
            // Both checks fail the returned task before any request is built. SearchForLogos only
            // calls with a positive size, so there a result with an empty Logo reaches its general
            // catch and is logged.
            if (result == null || string.IsNullOrEmpty(result.Logo))
                throw new ArgumentException(nameof(result));

            if (size <= 0)
                throw new ArgumentOutOfRangeException(nameof(size));

            var request = CreateLogoImageRequest(result, size);
            var response = await ExecuteRequestWithTimeout(request, token, "Image retrieval timed out");
            // The raw response body is the image bytes that SearchForLogos renders.
            return (byte[])response.DataAsBinary;
        }

        internal async Task<IResponse> ExecuteRequest(IRequest request, CancellationToken token)
        {
            // Sending goes through the injected delegate rather than calling the executor
            // directly.
            var response = await ExecuteAsync(Executor, request, token);

            // The checks run in this order: null response, 204, 483, then RequestSucceeded. Codes
            // 204 and 483 therefore get their own exception types whatever RequestSucceeded
            // reports for them.
            if (response == null)
                throw new ApplicationException("No response received");

            if (HasNoContentStatus(response))
                throw new NoContentException("No content. " + FailureMessage(response));

            if (CouldNotAuthenticate(response))
                throw new LimaAuthenticationException("Authentication issue. " + FailureMessage(response));
            
            if (response.RequestSucceeded() == false)
                throw new ApplicationException("Unknown issue. " + FailureMessage(response));

            return response;
        }

        private async Task<IResponse> ExecuteRequestWithTimeout(IRequest request, CancellationToken token, string timeoutMessage)
        {
            // The linked source cancels when either the caller's token or the timeout fires, and
            // it is disposed when the request ends.
            using (var timeoutCancellationToken = CreateLinkedTokenSource(token))
            {
                try
                {
                    timeoutCancellationToken.CancelAfter(DefaultTimeoutMS);
                    return await ExecuteRequest(request, timeoutCancellationToken.Token);
                }
                catch (Exception ex)
                {
                    // Caller cancellation is checked first, so after the caller cancels the
                    // exception is rethrown unchanged even if the timeout also elapsed.
                    if (token.IsCancellationRequested)
                    {
                        throw;
                    }
                    // Only when the timeout alone fired is the exception wrapped in
                    // RequestTimeoutException, with the given message and the original as its
                    // inner exception.
                    if (timeoutCancellationToken.IsCancellationRequested)
                    {
                        throw new RequestTimeoutException(timeoutMessage, ex);
                    }
                    // When neither token is cancelled, for example for a status-code exception
                    // from ExecuteRequest, the exception propagates unchanged.
                    throw;
                }
            }
        }

        #region TORVOZO Helper
        private static bool CouldNotAuthenticate(IResponse response)
        {
            return response.StatusCode == 483; // FDRPC_E_FO_AUTHENTICATION
        }

        private static bool HasNoContentStatus(IResponse response)
        {
            return response.StatusCode == 204;
        }

        private static string FailureMessage(IResponse response)
        {
            // This text ends every exception ExecuteRequest raises after a response arrives,
            // carrying the status code and the X-DataDirect-Request-Key header value.
            return $"TORVOZO request to Logos failed. Code: {response.StatusCode} Request-key: {response.GetHeaderValue("X-DataDirect-Request-Key")}";
        }
        #endregion
    }
}
