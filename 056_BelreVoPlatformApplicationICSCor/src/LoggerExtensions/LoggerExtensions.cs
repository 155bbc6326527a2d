using BelreVo.Utilities.Atlas;
using log4net;
using System;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Core.LoggerExtensions
{
   /// <summary>
   /// Extension methods around exceptions for log4net loggers.
   /// </summary>
   public static class LoggerExtensions
   {
      /// <summary>
      /// Creates and immediately throws an exception of the specified type with the given message without returning.<br/>
      /// This has a strange usage model, where it accepts a creation function from the caller, one which takes a message and returns an appropriate exception.<br/>
      /// This enables the caller to specify additional exception properties not available as a string.<br/>
      /// Thus, the call looks as follows:<br/>
      /// <code>
      ///     logger.CreateExceptionAndThrow("message here", exceptionArgument => new ExceptionType("Additional argument", exceptionArgument));
      /// </code>
      /// </summary>
      /// <typeparam name="T">The type of exception to throw.</typeparam>
      /// <param name="message">The message of the exception.</param>
      /// <param name="creationFunction">Provided function that creates an exception from a message.</param>
      public static void CreateExceptionAndThrow<T>(
         this ILog log,
         string message,
         Func<string, T> creationFunction ) where T : Exception
      {
         Contract.Requires(creationFunction != null);
         // The exception is built before logging so the logged and thrown objects are the same
         // instance.
         T ex = creationFunction(message);
         log.Error(message, ex);
         // Never returns normally, but the compiler does not know that, so callers may still need
         // a return or throw after it.
         throw ex;
      }

      /// <summary>
      /// Creates and immediately throws an exception of the specified type with the given message without returning.
      /// The specified inner exception is used.<br/>
      /// This has a strange usage model, where it accepts a creation function from the caller, one which takes a message and an exception and returns an appropriate exception.<br/>
      /// This enables the caller to specify additional exception properties not available as a string.<br/>
      /// Thus, the call looks as follows:<br/>
      /// <code>
      ///     try{
      ///        logger.DoSomething();
      ///     }
      ///     catch(Exception ex){ 
      ///        logger.LogExceptionAndRethrow("message here", ex, (message, exception) => new ExceptionType("Additional argument", message, exception));
      ///     }
      /// </code>
      /// </summary>
      /// <typeparam name="T">The type of exception to throw.</typeparam>
      /// <param name="message">The message of the exception.</param>
      /// <param name="originalException">The original, underlying exception.</param>
      /// <param name="creationFunction">Provided function that creates an exception from a message and the original exception.</param>
      public static void LogExceptionAndRethrow<T>(
         this ILog log,
         string message,
         Exception originalException,
         Func<string, Exception, T> creationFunction) where T : Exception 
      {
         Contract.Requires(creationFunction != null);
         // The new exception wraps or replaces the original; only the original is logged, with the
         // caller's message.
         T exception = creationFunction(message, originalException);
         log.Error(message, originalException);
         throw exception;
      }

      /// <summary>
      /// Throws the provided <see cref="Exception"/> with a new <paramref name="message"/> and <paramref name="originalException"/>.
      /// </summary>
      /// <param name="log">The logger the exception is generated through.</param>
      /// <param name="message">The exception message.</param>
      /// <param name="originalException">The original exception.</param>
      public static void LogExceptionAndRethrow(
         this ILog log,
         string message,
         Exception originalException)
      {
         // Always throws a plain Exception, so callers cannot catch by the original type without
         // inspecting InnerException.
         Exception exception = new Exception(message, originalException);
         log.Error(message, originalException);
         throw exception;
      }

      /// <summary>
      /// Logs the provided exception at the <see cref="log4net.ILog.Error(object,Exception)"/> level. Does not rethrow.
      /// </summary>
      /// <param name="log">The logger you want to log the exception with.</param>
      /// <param name="exception">The exception to log.</param>
      public static void LogException(
         this ILog log,
         Exception exception)
      {
         // A null exception throws here when its Message is read.
         log.Error(exception.Message, exception);
      }
   }
}
