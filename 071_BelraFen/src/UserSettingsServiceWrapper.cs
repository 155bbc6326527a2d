/*
 * Reads and writes the user-settings section on the UserSettings service through the data-service
 * executor, with an OnlineCache in front of reads. GetRawSettings serves a layer path from the
 * cache when it can; otherwise it issues a GET, turns a failed response into an exception, parses
 * the body as a string dictionary, logs timing and size, and caches the result.
 * ReplaceSettingsSection PUTs a whole dictionary under one layer path and, on success, stores it
 * in the cache under the current user's customization path. Both paths treat status 483 as an
 * authentication failure, but only the write swallows its exceptions; the read lets them reach the
 * caller.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Text;
using Newtonsoft.Json;
using BelreVo.Interop.DataService;
using BelreVo.Utilities.Atlas;

namespace BelraFen
{
    public class UserSettingsServiceWrapper : IServiceWrapper
    {
        private readonly OnlineCache _cache;

        public UserSettingsServiceWrapper() : this(null as OnlineCache) { }

        public UserSettingsServiceWrapper(OnlineCache cache)
        {
            // Without a supplied cache, each wrapper creates its own OnlineCache.
            _cache = cache ?? new OnlineCache();
        }
        
        private static IExecutor GetExecutor()
        {
            // Creates a new executor for each request, so nothing is shared between calls.
            return new ExecutorClass();
        }

        public Dictionary<string, string> GetRawSettings(string layerPath, bool promptToLogIn = false)
        {
            if (string.IsNullOrEmpty(layerPath))
            {
                // An empty path returns an empty result at once, with no cache lookup or network
                // call.
                return new Dictionary<string, string>();
            }

            OnlineCache.SettingsData cachedSettings = _cache.GetSettingsSection(layerPath);
            if (cachedSettings != null)
            {
                // A cache hit skips the request entirely, so promptToLogIn has no effect in that
                // case.
                return cachedSettings;
            }

            Log.Info($"============ FETCH for {layerPath} =============");
            var timer = Stopwatch.StartNew();
            IResponse response = UserSettingsServiceWrapper.GetUserSettings(layerPath, promptToLogIn);
            
            if (!response.RequestSucceeded())
            {
                string msg = FailureMessage(response) + ",  LayerPath: " + layerPath;
                // Status 483 becomes a NotAuthenticatedException and any other failure a plain
                // Exception. Both carry the status text, the request key and the layer path.
                throw CouldNotAuthenticate(response)
                    ? new NotAuthenticatedException(msg)
                    : new Exception(msg);
            }

            string rawJson = response.DataAsString;
            var settings = JsonConvert.DeserializeObject<Dictionary<string, string>>(response.DataAsString);

            double seconds = timer.Elapsed.TotalSeconds;
            // Written to tolerate null, because a body of "null" deserializes to a null
            // dictionary; LogOperationMetrics reports null counts and lengths as zero.
            LogOperationMetrics($"GetSettings (path={layerPath})", settings?.Count, seconds, rawJson?.Length);
            Log.Info(TruncateIfNeeded(response.DataAsString));
            _cache.AddSettings(layerPath, settings);

            // Callers never receive null.
            return settings ?? new Dictionary<string, string>();
        }

        [Serializable]
        [JsonObject(MemberSerialization.OptIn)]
        private class SettingsForUpload
        {
            /// <summary>
            /// Wraps the dictionary so the uploaded body has the shape {"settings": {...}}.
            /// </summary>
            [JsonProperty("settings")]
            public Dictionary<string, string> Settings { get; set; }
        }

        public void ReplaceSettingsSection(Dictionary<string, string> settings, string layerPath)
        {
            try
            {
                Stopwatch timer = Stopwatch.StartNew();
                IExecutor executor = UserSettingsServiceWrapper.GetExecutor();
                // The section name goes into the resource path, while the layer path and
                // removeMissingSettings are set as parameters.
                IRequest request = executor.CreateRequest("UserSettings", $"v2/sections/{Constants.DefaultSectionName}");
                request.HttpMethod = HttpMethod_t.HttpMethod_PUT;
                request.SetParameter(ParameterType_t.ParameterType_PATH_PARAM, "path", layerPath);
                request.SetParameter(ParameterType_t.ParameterType_PATH_PARAM, "removeMissingSettings", "true");

                var data = new SettingsForUpload { Settings = settings };
                string serializedSettings = JsonConvert.SerializeObject(data);
                request.Data = Encoding.UTF8.GetBytes(serializedSettings);

                // Auth prompting is allowed only while fendemex32 runs in this session; a 483 throws
                // NotAuthenticatedException, which is caught below as a warning.
                IResponse response = UserSettingsServiceWrapper.ExecuteRequestWithoutAuthPrompt(request, executor);
                if (!response.RequestSucceeded())
                {
                    throw new ApplicationException("Could not persist settings to User Settings. "
                        + FailureMessage(response)); // no need for CouldNotAuthenticate() comparison -- covered by other try-catch
                }

                // Gives fractional seconds: 1534 ms becomes 1.534 and is logged as "1.53".
                double seconds = timer.ElapsedMilliseconds / 1000.0;
                int? length = request.Data.Length;
                LogOperationMetrics($"Uploaded customizations", settings.Count, seconds, length);

                // update our cached value in OnlineCache
                string path = new SettingsPath(CredentialManager.CachedCredentials(), null).Customizations;
                // The cache key comes from the customization path of the cached credentials, not
                // from the layerPath argument.
                _cache.AddSettings(path, settings);
            }
            catch (NotAuthenticatedException)
            {
                // An authentication failure is logged as a warning and the upload is dropped; no
                // exception reaches the caller.
                Log.Warn("User not authenticated.  Canceling settings update to server.");
            }
            catch (Exception e)
            {
                // Any other failure, including a non-success response, is also logged and
                // swallowed.
                Log.Error(e);
            }
        }

        private static void LogOperationMetrics(string operationName, int? numberOfItems, double elapsed, int? length)
        {
            length = length ?? 0;
            numberOfItems = numberOfItems ?? 0;
            // Above 10000 bytes, the size is shown in whole kilobytes by integer division. For
            // example, 25600 gives "25K", while 10000 itself stays "10000".
            string lengthDescription = (length > 10000) ? $"{length / 1000}K" : $"{length}";

            Log.Info($"{operationName} completed in {elapsed.ToString("0.00")} seconds - {numberOfItems} items, {lengthDescription} bytes");
        }

        private static string TruncateIfNeeded(string input)
        {
            if (input == null || input.Length <= 128)
            {
                return input;
            }
            
            // Keeps the first 128 characters and appends "...", so long bodies do not flood the
            // log.
            return input.Substring(0, 128) + "...";
        }

        private static IResponse GetUserSettings(string layerPath, bool promptToLogIn = false)
        {
            IExecutor executor = GetExecutor();
            IRequest request = executor.CreateRequest("UserSettings", "settings");
            request.HttpMethod = HttpMethod_t.HttpMethod_GET;
            request.SetParameter(ParameterType_t.ParameterType_PATH_PARAM, "section", Constants.DefaultSectionName);

            if (promptToLogIn)
            {
                // When login prompting is allowed, a SystemEvents notification naming the path is
                // raised before the request, and resync is enabled on the request.
                SystemEvents.OnServiceCallWithLogin("Request for user settings from path: " + layerPath);
            }
            request.SetAllowResync(promptToLogIn);

            if (!string.IsNullOrEmpty(layerPath))
            {
                request.SetParameter(ParameterType_t.ParameterType_PATH_PARAM, "path", layerPath);
            }
            
            return executor.Execute(request);
        }
        private static IResponse ExecuteRequestWithoutAuthPrompt(IRequest request, IExecutor executor)
        {
            request.SetAllowResync(IsFendemex32Running());
            IResponse response = executor.Execute(request);

            if (CouldNotAuthenticate(response))
            {
                throw new NotAuthenticatedException();
            }

            return response;
        }
        private static bool CouldNotAuthenticate(IResponse response)
        {
            return response.StatusCode == 483;
        }
        private static string FailureMessage(IResponse response)
        {
            // The request key is read from the X-DataDirect-Request-Key response header and joined
            // with the status code and status text.
            return $"TORVOZO request to UserSettings for AtlasOfflineSettings failed. "
                        + $"Code: {response.StatusCode} StatusText: {response.StatusText} Request-key: {response.GetHeaderValue("X-DataDirect-Request-Key")}";
        }

        private static bool IsFendemex32Running()
        {
            return ProcessHelper.ProcessExistsInCurrentSession("fendemex32");
        }
    }
}
