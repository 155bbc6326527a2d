/*
 * Implements ILoggingService without keeping any state: each lookup builds a fresh
 * PassthroughLogManager for the key, so CreateLogger, GetLogger and GetOrCreateLogger behave
 * alike, and two calls with one key give separate instances.
 */
using BelreVo.Platform.Application.ICS.Core.Services;
using System.Collections.Generic;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Core.Logging
{
   public class DefaultLoggingService : ILoggingService
   {
      public ILogInfoManager CreateLogger(string loggingKey)
      {
         Contract.Ensures(Contract.Result<ILogInfoManager>() != null);
         return new PassthroughLogManager(loggingKey);
      }

      public ILogInfoManager GetLogger(string loggingKey)
      {
         Contract.Ensures(Contract.Result<ILogInfoManager>() != null);
         return new PassthroughLogManager(loggingKey);
      }

      public ILogInfoManager GetOrCreateLogger(string loggingKey)
      {
         Contract.Ensures(Contract.Result<ILogInfoManager>() != null);
         return new PassthroughLogManager(loggingKey);
      }

      /// <summary>
      /// Builds a passthrough collection over the given key set, which must not be null.
      /// </summary>
      public ILoggerCollectionManager GetLoggers(ISet<string> loggingKeys)
      {
         Contract.Requires(loggingKeys != null);
         return new PassthroughLoggerCollectionManager(loggingKeys);
      }

      /// <summary>
      /// Reports false for every key, whatever loggers were handed out.
      /// </summary>
      public bool IsCurrentlyLoggingForKey(string loggingKey)
      {
         return false;
      }
   }
}
