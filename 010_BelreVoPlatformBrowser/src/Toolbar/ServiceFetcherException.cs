/*
 * Error raised when a service fetch fails or its response reports failure.
 */
using System;

namespace BelreVo.Platform.Browser.Toolbar
{
   public class ServiceFetcherException : Exception
   {
      public ServiceFetcherException(string message) : base(message) { }
      public ServiceFetcherException(string message, Exception e) : base(message, e) { }
   }
}
