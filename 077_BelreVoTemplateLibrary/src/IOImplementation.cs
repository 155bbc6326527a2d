/*
 * Implements the template library's settings and I/O hooks. Cache location, check frequency and
 * the refresh flag come from the OfficeIntegration registry key, with fallbacks. File reads,
 * writes, timestamps and deletes wrap System.IO and add logging. Fetch and the recently-viewed
 * methods send Executor requests to the oi-template-library-files server, while
 * HandleCustomRedirection downloads a URL with HttpClient. That download builds its handler with
 * GetProxyCapableHttpClientHandler and runs inside RunWithProxyHandling, which on a 407 proxy
 * error loads proxy credentials into the same handler and runs the download again.
 */
using BelreVo.Interop.DataService;
using BelreVo.Utilities.Atlas;
using newtonJson = Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;

namespace BelreVo.TemplateLibrary
{
    /// <summary>
    /// A concrete implementation of the IInputOutput interface
    /// </summary>
    internal class IOImplementation : IInputOutput, ISettings
    {
        /// <summary>
        /// Returns the registry override when it is not blank; otherwise returns the standard cache
        /// directory plus a TemplateLibrary subfolder with a trailing backslash.
        /// </summary>
        string ISettings.CachePath()
        {
            var path = RegistryHelper.GetRegistryStringSetting("OfficeIntegration", "TemplateLibraryCachePath", "");

            if (string.IsNullOrWhiteSpace(path))
            {
                path = FileLocations.CacheDir;
                path = Path.Combine(path, @"TemplateLibrary\");
            }

            return path;
        }

        int ISettings.MaxCheckFrequencyInMinutes()
        {
            // Falls back to 5 when the setting is blank or not an integer; e.g. "15" gives 15 and
            // "abc" gives 5. Any integer that parses, including zero or a negative number, is
            // returned unchanged.
            var timespanString = RegistryHelper.GetRegistryStringSetting("OfficeIntegration", "TemplateLibraryCheckFrequency", "");
                var value = 5;

            if (!string.IsNullOrWhiteSpace(timespanString) && int.TryParse(timespanString, out var result)) {
                value = result;
            }
                return value;
        }

        bool ISettings.DisableRefreshWorbook()
        {
            return RegistryHelper.GetRegistryBoolSetting("OfficeIntegration", "TemplateLibraryDisableRefreshWb", false);
        }

        void IInputOutput.EnsurePathExists(string filename)
        {
            // Creates the directory part of a full file path, meaning everything before the last
            // backslash; e.g. C:\cache\TemplateLibrary\history.json creates
            // C:\cache\TemplateLibrary. The path must contain a backslash, otherwise LastIndexOf
            // gives -1 and Substring throws. Directories that already exist are left as they are.
            Directory.CreateDirectory(filename.Substring(0, filename.LastIndexOf('\\')));
        }

        /// <summary>
        /// Requests the template stored under key from the tl-no-redir endpoint, escaping the key
        /// so that slashes and spaces travel as one path segment. Returns null with a null wrapper
        /// when the request could not be created or executed; otherwise returns the server's status
        /// code and a wrapper around the response.
        /// </summary>
        HttpStatusCode? IInputOutput.Fetch(string key, TemplateListManager.Timeout timeout, out IResponseWrapper responseWrapper)
        {
            IResponse response = null;
            try
            {
                var executor = new Executor();
                var request = executor.CreateRequest("oi-template-library-files", "tl-no-redir/" + Uri.EscapeDataString(key));

                if (StandaloneUtilities.IsStandaloneOfficeUser())
                {
                    request.SetAllowResync(false);
                }

                // Only the Short value changes the request; any other timeout value keeps the
                // executor's default.
                if (timeout == TemplateListManager.Timeout.Short)
                {
                    request.Timeout = TemplateListManager.Constants.ShortTimeoutInMs;
                }
                response = executor.Execute(request);
            }
            catch (Exception e)
            {
                TLLog.Error("Error while creating 'oi-template-library-files' request for '" + key + "'", e);
            }
            finally
            {
                // Assigned in finally so the out parameter is set on every path, including after a
                // logged exception, when response is still null.
                responseWrapper = response == null ? null : new ResponseWrapper(response);
            }

            // The null-conditional access keeps a missing response as null instead of turning it
            // into a status code.
            return (HttpStatusCode?) response?.StatusCode;
        }

        /// <summary>
        /// Sets the proxy's PI credentials from BelreVo settings
        /// </summary> 
        private static bool SetBasicAuthCredentials(IWebProxy proxy)
        {
           // The force flag takes priority over stored credentials: the process's default network
           // credentials are used and the credential store is never queried.
           if (RegistrySettings.ForceCachedDefaultNetworkCredentials)
            {
                proxy.Credentials = CredentialCache.DefaultNetworkCredentials;
                return true;
            }

            var username = "";
            var password = "";
            try
            {
                // The native credential API has separate entry points for 64-bit and 32-bit
                // processes, so the call is chosen by the current process's bitness.
                if (Environment.Is64BitProcess)
                {
                    CredentialsApi.GetHttpProxyCredentialsx64(ref username, ref password);
                }
                else
                {
                    CredentialsApi.GetHttpProxyCredentials(ref username, ref password);
                }
            }
            catch (Exception e)
            {
                TLLog.Error("Failed to get proxy credentials from BelreVo settings", e);
                return false;
            }

            // Only when both values are empty is this treated as nothing stored; a username
            // without a password, or the reverse, is still applied as a NetworkCredential.
            if (string.IsNullOrEmpty(username) && string.IsNullOrEmpty(password))
            {
                TLLog.Debug("No proxy credentials saved in BelreVo settings");
                return false;
            }

            proxy.Credentials = new NetworkCredential(username, password);
            return true;
        }
        
        /// <summary>
        /// Check if the exception is caused by an error because of an expected proxy, or one of its Inner Exceptions is
        /// </summary>
        private static bool IsProxyException(Exception ex)
        {
            // Matches by message text. It accepts an HttpRequestException or WebException whose
            // message contains 407, e.g. from EnsureSuccessStatusCode on a Proxy Authentication
            // Required response, or one whose inner exception chain holds such an exception.
            // Recursion stops at the first exception of neither type, because the type check is
            // evaluated first.
            return 
                (ex is HttpRequestException || ex is WebException) 
                && ( ex.Message.Contains("407") // Proxy authentification required
                    || (ex.InnerException != null && IsProxyException(ex.InnerException)) );
        }
        
        /// <summary>
        ///  Execute the action (typically a request) and if caught a proxy error exception, handle the custom proxy authentification and then perform the action again
        /// </summary>
        public static void RunWithProxyHandling(Action action, HttpClientHandler handler)
        {
            // Returns false, so the caller rethrows the original exception, when it is not a proxy
            // error or proxy credentials are switched off. For a proxy error it stores basic-auth
            // credentials on handler.Proxy and runs action a second time; any exception from that
            // retry propagates unhandled.
            bool HandleException(HttpRequestException ex)
            {
                TLLog.Debug($"First try HttpRequestException: {ex.Message}");
                if (!IsProxyException(ex) || RegistrySettings.SkipProxyCredentials)
                {
                    return false;
                }

                // If we get a 407 and get our own proxy credentials from the user, we have to manually set username and password, Windows isn't doing this by default
                if (!SetBasicAuthCredentials(handler.Proxy))
                {
                    // Thrown when no credentials could be obtained; it replaces the original
                    // exception but keeps its message text.
                    throw new Exception($"Failed to obtain basic auth credentials. Original exception: {ex.Message}");
                }

                action();
                TLLog.Debug($"Proxy handler: succeeded after setting basic auth");
                return true;
            }
                
            // Exceptions that are neither HttpRequestException nor AggregateException are
            // rethrown as is.
            try
            {
                action();
            }
            catch (Exception ex)
            {
                if (ex is HttpRequestException)
                {
                    if (!HandleException(ex as HttpRequestException))
                    {
                        throw;
                    }
                }
                else if (ex is AggregateException)
                {
                    // For an aggregate, each flattened inner exception must be a proxy-error
                    // HttpRequestException that HandleException resolves; the first one that is
                    // not rethrows the whole aggregate. Each resolved inner exception runs action
                    // again, so an aggregate holding two proxy errors retries twice.
                    foreach (var inner in (ex as AggregateException).Flatten().InnerExceptions)
                    {
                        if (!(inner is HttpRequestException) || !HandleException(inner as HttpRequestException))
                        {
                            throw;
                        }
                    }
                }
                else
                {
                    throw;
                }
            }
        }
        
        /// <summary>
        /// Creates a HttpClientHandler that will use credentials from BelreVo tools or Windows where applicable
        /// </summary>
        private HttpClientHandler GetProxyCapableHttpClientHandler()
        {
            // Three levels, each gated by a registry switch. SkipHttpCredentials returns a plain
            // handler with no credentials. SkipProxyCredentials adds only the user's default
            // credentials for the target server. Otherwise the system default proxy is also
            // attached with the default credentials.
            var handler = new HttpClientHandler ();
            if (RegistrySettings.SkipHttpCredentials)
            {
                return handler;
            }
            
            handler.UseDefaultCredentials = true;
            if (RegistrySettings.SkipProxyCredentials)
            {
                return handler;
            }
            
            try
            {
                // Just set the default credentials to cache, and the authentication will try these cached credentials whenever
                // requested for authentication
                IWebProxy proxy = WebRequest.DefaultWebProxy;
                proxy.Credentials = CredentialCache.DefaultCredentials;
                handler.Proxy = proxy;
            } catch (Exception e)
            {
                // A failure here is logged and the handler is still returned, keeping the server
                // credentials set above.
                TLLog.Error("Error setting proxy credentials", e);
            }

            return handler;
        }

        /// <summary>
        /// Download a file from the given URL and overwrite <param name="localFilename">localFilename</param> the file if it already exists there
        /// Throws a HttpRequestException on failure to retrieve files
        /// </summary>
        void IInputOutput.HandleCustomRedirection(string url, string localFilename, out string newEtag, out bool failedToDownload)
        {
            failedToDownload = false;
            newEtag = null;

            try
            {
                HttpClientHandler handler = GetProxyCapableHttpClientHandler();
                using (var client = new HttpClient(handler, true))
                {
                    // The body is written to a fresh temp file and replaces localFilename only
                    // after the copy completes, so an existing local copy stays intact when the
                    // request or copy fails.
                    string tempfile = Path.GetTempFileName();
                    string tempEtag = null;
                    
                    // The lambda recreates the temp file on each run, so a retry after proxy
                    // authentication truncates any partial data from the first attempt.
                    RunWithProxyHandling(
                        () =>
                        {
                            using (FileStream fs = File.Create(tempfile))
                            {
                                using (Task<HttpResponseMessage> response = client.GetAsync(url))
                                {
                                    // A non-success status throws HttpRequestException directly,
                                    // whereas failures inside the task surface from Result as
                                    // AggregateException; RunWithProxyHandling and the catches
                                    // below handle both kinds.
                                    response.Result.EnsureSuccessStatusCode();
                                    // The ETag is stored without its surrounding quotes, the same
                                    // form ResponseWrapper gives for Etag.
                                    tempEtag = response.Result.Headers.ETag.Tag.Trim(new[] {'"'});
                                    response.Result.Content.CopyToAsync(fs).Wait();
                                }   
                            }
                        }, handler);

                    // File.Move does not overwrite, so any existing target is deleted first.
                    if (File.Exists(localFilename))
                    {
                        File.Delete(localFilename);
                    }

                    File.Move(tempfile, localFilename);

                    // Set only after the file is in place, so newEtag stays null whenever an
                    // exception escapes.
                    newEtag = tempEtag;
                }
            }
            catch (HttpRequestException ex)
            {
                // failedToDownload marks HTTP-level failures; the exception is still rethrown to
                // the caller.
                failedToDownload = true;
                TLLog.Error("Failed to retrieve file from " + url, ex);
                throw;
            }
            catch (AggregateException errors)
            {
                TLLog.Error("Aggregated errors while saving file from " + url, null);
                bool failedBecauseOfHttpException = false;
                // The predicate returns true for every inner exception, which marks all of them
                // handled, so Handle itself never throws here. It only logs each one and records
                // whether any was an HttpRequestException; the original aggregate is then
                // rethrown.
                errors.Handle(innerException =>
                {
                    if (innerException is HttpRequestException)
                    {
                        failedBecauseOfHttpException = true;
                    }
                    TLLog.Error($"Sub exception (type {innerException.GetType()}): ", innerException);

                    return true;
                });

                if (failedBecauseOfHttpException)
                {
                    failedToDownload = true;
                }

                throw;
            }
            catch (Exception ex)
            {
                // Other errors, such as IO failures during the delete or move, are logged with
                // both paths and rethrown without setting failedToDownload.
                TLLog.Error("Error while saving file from " + url + " to '" + localFilename + "'", ex);
                throw;
            }
        }

        /// <summary>
        /// Save file using path <param name="localFilename">filename</param>, in the same
        /// format as retrieved from the Template Library
        /// </summary>
        bool IInputOutput.SaveFileAs(IResponseWrapper response, string localFilename)
        {
            // Returns false only for UnauthorizedAccessException, after logging it; File.Create
            // truncates any existing file first.
            try
            {
                // Do the output the easy way, and throw any IO exceptions.
                using (FileStream fs = File.Create(localFilename))
                {
                    // DataAsBinary is typed as Array, and the as cast expects it to hold a byte[].
                    fs.Write(response.DataAsBinary as byte[], 0, response.DataAsBinary.Length);
                }
            }
            catch (UnauthorizedAccessException ex)
            {
                TLLog.Error("Error writing to '" + localFilename + "'", ex);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Text counterpart used for JSON cache files, with the same rule: false only for
        /// UnauthorizedAccessException.
        /// </summary>
        bool IInputOutput.SaveFileAs(string fileContent, string localFilename)
        {
            try
            {
                // Do the output the easy way, and throw any IO exceptions.
                using (var fs = File.CreateText(localFilename))
                {
                    fs.Write(fileContent);
                }
            }
            catch (UnauthorizedAccessException ex)
            {
                TLLog.Error("Error writing to '" + localFilename + "'", ex);
                return false;
            }

            return true;
        }

        string IInputOutput.CalculateMD5FromFile(string localFilename)
        {
            return TemplateListParser.CalculateMD5FromFile(localFilename);
        }

        string IInputOutput.ReadAllText(string inputFile)
        {
            return File.ReadAllText(inputFile);
        }

        DateTime IInputOutput.LastModification(string inputFile)
        {
            try
            {
                // A blank name and any exception both yield DateTime.MinValue, the earliest
                // possible value, instead of throwing.
                return string.IsNullOrWhiteSpace(inputFile) ? DateTime.MinValue : File.GetLastWriteTime(inputFile);
            }
            catch (Exception e)
            {
                TLLog.TraceMsg("Error checking LastModification(" + inputFile + ")", e);
                return DateTime.MinValue;
            }
        }

        /// <summary>
        /// The result has three meanings. Null means a non-200 status, a missing response or any
        /// exception. An empty list means an empty body or JSON null. Otherwise it is the UTF-8
        /// JSON array of keys. RecentlyViewedTemplates.UpdateFromServer ignores null, so a failed
        /// fetch keeps the cached list.
        /// </summary>
        List<string> IInputOutput.GetRecentlyViewed()
        {
            try
            {
                var executor = new Executor();
                const string apiServer = "oi-template-library-files";

                var request = executor.CreateRequest(apiServer, "get-recently-viewed-templates-list");
                request.HttpMethod = HttpMethod_t.HttpGet;
                var response = executor.Execute(request);
                if (response?.StatusCode != 200)
                {
                    TLLog.Error($"Error fetching recently viewed list: {response}, {response?.StatusCode}");
                    return null;
                }

                if (response?.DataAsBinary == null || response.DataAsBinary.Length == 0)
                {
                    return new List<string>();
                }
                
                return newtonJson.JsonConvert.DeserializeObject<List<string>>(Encoding.UTF8.GetString(response.DataAsBinary as byte[])) ?? new List<string>();
            }
            catch (Exception e)
            {
                TLLog.Error("Error fetching recently viewed list", e);
                return null;
            }
        }

        void IInputOutput.UpdateRecentlyViewed(string templateKey)
        {
            try
            {
                var executor = new Executor();
                const string apiServer = "oi-template-library-files";
                
                var request = executor.CreateRequest(apiServer, "update-recently-viewed-templates-list");
                request.HttpMethod = HttpMethod_t.HttpPost;
                request.SetParameter(ParameterType_t.Template, "template_key", templateKey);
                var response = executor.Execute(request);
                // Success is 204. Any other status or a missing response is only logged, and
                // exceptions are swallowed, so callers never see a failure.
                if (response?.StatusCode != 204)
                {
                    TLLog.Error($"Error updating recently viewed list: {response}, {response?.StatusCode}");
                }
            }
            catch (Exception e)
            {
                TLLog.Error("Error updating recently viewed for '" + templateKey + "'", e);
            }
        }
        
        /// <summary>
        /// Any exception from the check is logged and reported as false, the same as a missing
        /// file.
        /// </summary>
        public bool FileExists(string path)
        {
            try
            {
                return File.Exists(path);
            }
            catch (Exception e)
            {
                TLLog.Error("Error checking if the path = " + path + " exist or not", e);
                return false;
            }
        }
        
        /// <summary>
        /// Returns true whenever File.Delete does not throw, which includes a path that did not
        /// exist; exceptions are logged and give false.
        /// </summary>
        public bool DeleteFile(string path)
        {
            try
            {
                File.Delete(path);
                return true;
            }
            catch (Exception e)
            {
                TLLog.Error("Error deleting the path = '" + path + "'",e);
            }
            
            return false;
        }

        /// <summary>
        /// Each property reads the registry on every access, so a changed switch applies to the
        /// next call without a restart.
        /// </summary>
        private static class RegistrySettings
        {
            private const string RegistryPath = "OfficeIntegration";

            public static bool SkipProxyCredentials
                => RegistryHelper.GetRegistryBoolSetting(RegistryPath, "TemplateLibrarySkipProxyCredentials", false);

            public static bool ForceCachedDefaultNetworkCredentials
                => RegistryHelper.GetRegistryBoolSetting(RegistryPath,
                    "TemplateLibraryForceDefaultProxyCredentials", false);

            public static bool SkipHttpCredentials
                => RegistryHelper.GetRegistryBoolSetting(RegistryPath, "TemplateLibrarySkipHttpCredentials",
                    false);
        }

        /// <summary>
        /// The constructor rejects null, which is why Fetch wraps only a non-null response.
        /// </summary>
        private class ResponseWrapper : IResponseWrapper
        {
            private readonly IResponse _response;

            public ResponseWrapper(IResponse response)
            {
                _response = response ?? throw new ArgumentNullException(nameof(response));
            }
            
            Array IResponseWrapper.DataAsBinary => _response.DataAsBinary;
            /// <summary>
            /// Quotes are trimmed from both ends, e.g. a header value "abc" in quotes becomes abc,
            /// the same form HandleCustomRedirection returns.
            /// </summary>
            string IResponseWrapper.Etag => _response.GetHeaderValue("Etag").Trim(new char[] { '"' });
            string IResponseWrapper.Location => _response.GetHeaderValue("Location");
            string IResponseWrapper.StatusText => _response.StatusText;
            uint IResponseWrapper.StatusCode => _response.StatusCode;

        }
    }
}
