/*
 * Fetches one JSON payload through a data-service request named "ALVATECAdmin" and caches it in
 * static fields that every instance shares, guarded by a reader-writer lock. Each public getter
 * goes through GetData. GetData takes a snapshot of the cache under the read lock. It then either
 * wraps the cached string in the requested view type at once, or runs the request, stores a 200
 * response body under the write lock and builds the view in a continuation. The synchronous
 * getters block on the async ones and wrap any failure in AlvatecAdminException.
 */
using System;
using System.Threading.Tasks;
using BelreVo.Interop.DataService;
using System.Threading;
using Newtonsoft.Json;

namespace BelreVo.Platform.DataServices
{
    public class AlvatecAdminService
    {
        /// <summary>
        /// Snapshot of the string and its timestamp, copied together under one lock so a reader
        /// never pairs a new payload with an old time.
        /// </summary>
        private struct CacheAndLastUpdatedTime
        {
            public string Cache { get; set; }
            public DateTime? TimeLastUpdated { get; set; }
        }
        
        /// <summary>
        /// Static like the cache it guards, so every instance of the service coordinates on the
        /// same lock.
        /// </summary>
        private static readonly ReaderWriterLockSlim cacheLock = new ReaderWriterLockSlim();
        /// <summary>
        /// Null until the first successful fetch, and GetData treats null as "must fetch" whatever
        /// maxCacheAge is.
        /// </summary>
        private static string cachedJsonResponse;
        /// <summary>
        /// Per instance, so it only affects requests this instance sends; the cache they fill is
        /// still shared.
        /// </summary>
        private bool shouldPreventResync = false;
        
        public static DateTime? LastUpdated { get; private set; }        

        public bool ShouldPreventResync
        {
            get { return this.shouldPreventResync; }
            set { this.shouldPreventResync = value; }
        }

        /// <summary>
        /// With no timestamp the cache is never stale. Example: with a maxCacheAge of 5 minutes, a
        /// cache written 6 minutes ago is stale, and so is one written exactly 5 minutes ago
        /// because the test is &gt;=. A zero maxCacheAge makes every timestamped cache stale.
        /// </summary>
        private bool IsCacheStale(TimeSpan maxCacheAge, DateTime? actualCacheUpdateTime)
        {
            if(actualCacheUpdateTime.HasValue)
            {
                return DateTime.UtcNow - actualCacheUpdateTime >= maxCacheAge;
            }
            return false;
        }

        private Task<IResponse> HitAlvatecAdminAsync(CancellationToken cancellationToken)
        {            
            var executor = new ExecutorClass();
            var request = executor.CreateRequest("ALVATECAdmin", "");

            // Resync is only switched off when the flag is set; otherwise the request keeps
            // whatever its default is.
            if (this.shouldPreventResync)
            {
                request.SetAllowResync(false);
            }
            
            return executor.ExecuteAsync(request, cancellationToken);
        }

        /// <summary>
        /// Wait reports a faulted or canceled task as an AggregateException. That
        /// AggregateException, with any AlvatecAdminException thrown inside the task nested in it,
        /// becomes the inner exception of a new AlvatecAdminException with an empty message.
        /// </summary>
        private void WaitOnTaskAndThrowInnerExceptions(Task completedTask)
        {
            try
            {
                completedTask.Wait();
            }
            catch (Exception ex)
            {
                throw new AlvatecAdminException("", ex);
            }
        }

        /// <summary>
        /// The continuation has no TaskContinuationOptions, so it runs even when the request
        /// faulted or was canceled. UpdateCache then rethrows that through Result. If the token is
        /// canceled before the continuation starts, the returned task is canceled instead.
        /// </summary>
        private Task<string> HitAlvatecAdminAndUpdateCache(CancellationToken cancellationToken)
        {
            return HitAlvatecAdminAsync(cancellationToken).ContinueWith(UpdateCache, cancellationToken);
        }

        private string UpdateCache(Task<IResponse> originalTask)
        {            
            var response = originalTask.Result;
            // Any status other than 200 throws before the cache is touched, so an earlier payload
            // and its timestamp survive a failed refresh.
            if (response.StatusCode != 200)
            {
                throw new AlvatecAdminException(string.Format("Unexpected HTTP response status code: {0}  ChainId: {1}", response.StatusCode, response.GetHeaderValue("X-DataDirect-Request-Key")));
            }
            return UpdateCache(response.DataAsString).Cache;            
        }

        /// <summary>
        /// The string and LastUpdated change together under the write lock. The returned snapshot
        /// is built inside the lock, so it matches what was stored even if another writer runs
        /// right after.
        /// </summary>
        private CacheAndLastUpdatedTime UpdateCache(string response)
        {
            cacheLock.EnterWriteLock();
            try
            {
                cachedJsonResponse = response;
                LastUpdated = DateTime.UtcNow;
                return new CacheAndLastUpdatedTime { Cache = cachedJsonResponse, TimeLastUpdated = LastUpdated };
            }
            finally
            {
                cacheLock.ExitWriteLock();
            }                                    
        }

        private CacheAndLastUpdatedTime GetCacheAndLastUpdatedSafely()
        {
            cacheLock.EnterReadLock();
            try
            {
                return new CacheAndLastUpdatedTime { Cache = cachedJsonResponse, TimeLastUpdated = LastUpdated };
            }
            finally
            {
                cacheLock.ExitReadLock();
            }
        }        

        /// <summary>
        /// taskTransformation builds T on the fetch path, and tFactory(tInFactory(json)) builds it
        /// from the cached string. On the cached path the task is already complete and the token is
        /// never checked. Any exception from the factories is thrown from GetData itself rather
        /// than through the task.
        /// </summary>
        private Task<T> GetData<T, TIn>(TimeSpan? maxCacheAge, CancellationToken cancellationToken, Func<Task<string>, T> taskTransformation, Func<TIn, T> tFactory, Func<string, TIn> tInFactory)
        {
            var cacheAndLastUpdated = GetCacheAndLastUpdatedSafely();
            // Example: with maxCacheAge null, only an empty cache causes a fetch. With 10 minutes
            // and a cache written 12 minutes ago, it fetches again.
            if(cacheAndLastUpdated.Cache == null || (maxCacheAge != null && IsCacheStale((TimeSpan) maxCacheAge, cacheAndLastUpdated.TimeLastUpdated)))
            {
                // No lock is held across the fetch, so two callers that both find the cache stale
                // each send a request, and the later store wins.
                return HitAlvatecAdminAndUpdateCache(cancellationToken).ContinueWith(taskTransformation, cancellationToken);
            }
            
            var result = new TaskCompletionSource<T>();
            result.SetResult(tFactory(tInFactory(cacheAndLastUpdated.Cache)));
            return result.Task;
        }

        /// <summary>
        /// Blocks the calling thread and cannot be canceled, because the async overload it uses
        /// passes CancellationToken.None.
        /// </summary>
        public CAccessInfo GetCAccessInfo(TimeSpan? maxCacheAge = null)
        {
            var task = GetCAccessInfoAsync(maxCacheAge);
            WaitOnTaskAndThrowInnerExceptions(task);
            return task.Result;
        }

        public SuperClientInfo GetSuperClientInfo(TimeSpan? maxCacheAge = null)
        {
            var task = GetSuperClientInfoAsync(maxCacheAge);
            WaitOnTaskAndThrowInnerExceptions(task);
            return task.Result;
        }

        public UserInfo GetUserInfo(TimeSpan? maxCacheAge = null)
        {
            var task = GetUserInfoAsync(maxCacheAge);
            WaitOnTaskAndThrowInnerExceptions(task);
            return task.Result;
        }

        public Task<UserInfo> GetUserInfoAsync(CancellationToken cancellationToken, TimeSpan? maxCacheAge = null)
        {
            // The three lambdas give the same UserInfo on both paths; only the source of the JSON
            // differs, a finished fetch task or the cached string.
            return GetData(maxCacheAge, cancellationToken,
                (Task<String> jsonTask) => new UserInfo(new RawAlvatecAdminData(jsonTask.Result)),
                (RawAlvatecAdminData rawData) => new UserInfo(rawData),
                (string json) => new RawAlvatecAdminData(json));
        }

        public Task<UserInfo> GetUserInfoAsync(TimeSpan? maxCacheAge = null)
        {
            return GetUserInfoAsync(CancellationToken.None, maxCacheAge);
        }

        public Task<CAccessInfo> GetCAccessInfoAsync(CancellationToken cancellationToken, TimeSpan? maxCacheAge = null)
        {
            return GetData(maxCacheAge, cancellationToken,
                (Task<String> jsonTask) => new CAccessInfo(new RawAlvatecAdminData(jsonTask.Result)),
                (RawAlvatecAdminData rawData) => new CAccessInfo(rawData),
                (string json) => new RawAlvatecAdminData(json));
        }

        public Task<CAccessInfo> GetCAccessInfoAsync(TimeSpan? maxCacheAge = null)
        {
            return GetCAccessInfoAsync(CancellationToken.None, maxCacheAge);
        }

        public Task<SuperClientInfo> GetSuperClientInfoAsync(CancellationToken cancellationToken, TimeSpan? maxCacheAge = null)
        {
            return GetData(maxCacheAge, cancellationToken, 
                (Task<String> jsonTask) => new SuperClientInfo(new RawAlvatecAdminData(jsonTask.Result)),
                (RawAlvatecAdminData rawData) => new SuperClientInfo(rawData),
                (string json) => new RawAlvatecAdminData(json));
        }

        public Task<SuperClientInfo> GetSuperClientInfoAsync(TimeSpan? maxCacheAge = null)
        {
            return GetSuperClientInfoAsync(CancellationToken.None, maxCacheAge);
        }

        public RawAlvatecAdminData GetRawAlvatecAdminData(TimeSpan? maxCacheAge = null)
        {
            var task = GetRawAlvatecAdminDataAsync(CancellationToken.None, maxCacheAge);
            WaitOnTaskAndThrowInnerExceptions(task);
            return task.Result;
        }

        public Task<RawAlvatecAdminData> GetRawAlvatecAdminDataAsync(CancellationToken cancellationToken, TimeSpan? maxCacheAge = null)
        {
            // tInFactory is the identity here, so the cached string goes straight into the
            // RawAlvatecAdminData constructor.
            return GetData(maxCacheAge, cancellationToken,
                (Task<String> jsonTask) => new RawAlvatecAdminData(jsonTask.Result),
                (string json) => new RawAlvatecAdminData(json),
                (string json) => json);
        }

        public Task<RawAlvatecAdminData> GetRawAlvatecAdminDataAsync(TimeSpan? maxCacheAge = null)
        {
            return GetRawAlvatecAdminDataAsync(CancellationToken.None, maxCacheAge);
        }
    }
}
