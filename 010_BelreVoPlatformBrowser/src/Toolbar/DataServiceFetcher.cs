/*
 * Fetches binary data by sending a request to a named data service for a named source. Failures
 * come back as a ServiceFetcherException inside the returned task.
 */
using BelreVo.Interop.DataService;
using BelreVo.Platform.DataServices;
using System;
using System.Threading.Tasks;

namespace BelreVo.Platform.Browser.Toolbar
{
   public class DataServiceFetcher : IServiceFetcher
   {
      /// <summary>
      /// Created in the constructor and reused for every Fetch call on this instance.
      /// </summary>
      private readonly IExecutor executor;
      private readonly string serviceName = string.Empty;
      private readonly string sourceName = string.Empty;

      public DataServiceFetcher(string serviceName, string sourceName)
      {
         this.serviceName = serviceName;
         this.sourceName = sourceName;
         executor = new Executor();
      }

      /// <summary>
      /// The continuation runs once the request finishes. A faulted request is rethrown with the
      /// original exceptions as the inner exception. A completed request whose response reports
      /// failure also throws. Otherwise the binary payload is returned, or null if it is not a byte
      /// array.
      /// </summary>
      public Task<byte[]> Fetch()
      {
         IRequest request = executor.CreateRequest(serviceName, sourceName);
         return executor.ExecuteAsync(request).ContinueWith((respTask) =>
         {
            if (respTask.Exception == null)
            {
               IResponse response = respTask.Result;
               if (!response.RequestSucceeded())
               {
                  throw new ServiceFetcherException(
                     $"IResponse.RequestSucceeded() Error in {serviceName} when fetching {sourceName}");
               }
               return response.DataAsBinary as byte[];
            }
            else
            {
               throw new ServiceFetcherException($"In {nameof(DataServiceFetcher)}.Fetch(), IResponse.ExecuteAsync() has encountered exception.", respTask.Exception);
            }
         });
      }

      public string GetSourceName()
      {
         return sourceName;
      }
   }
}
