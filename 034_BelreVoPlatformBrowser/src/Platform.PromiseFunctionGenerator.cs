/*
 * Wraps native API functions as promise-style functions that the browser calls with an argument
 * array and success and failure callbacks. A synchronous form reports its result at once. A
 * callback-driven form sends its result back to the calling thread's dispatcher. A background-task
 * form reports on the caller's synchronization context. Exceptions from the wrapped function or
 * the argument parser become failure calls carrying the message, and AsyncExecute logs COM errors
 * from the callbacks instead of throwing them.
 */
using System;
using System.Runtime.InteropServices;
using System.Threading;
using System.Threading.Tasks;
using BelreVo.Interop.Browser;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Platform.Browser
{
	public class PromiseFunctionGenerator
	{
	   public static JSAPIPromiseFunction CreatePromiseFunction(JavascriptRegistration.JSAPIFunction function)
	   {
		  Action<Array, IJavaScriptFunction, IJavaScriptFunction> safeCallback =
			 (arguments, success, failure) =>
			 {
				object result = null;
				object[] resultArray = null;
				try
				{
				    function(arguments, ref result);
                   
				    // A null result calls success with a null array rather than a one-element
				    // array holding null.
				    if (result != null)
				    {
					    resultArray = new object[] { result };
				    }
				    // This call sits inside the try, so a non-COM exception raised while calling
				    // success is reported through failure as well.
				    AsyncExecute(success, resultArray);
				}
				catch (Exception e)
				{
				    AsyncExecute(failure, new object[] { e.Message });
				}
			 };

	      // The outer lambda only adapts safeCallback to the JSAPIPromiseFunction delegate type.
	      return ((Array args, IJavaScriptFunction success, IJavaScriptFunction failure) => { safeCallback(args, success, failure); });
	   }

		public static JSAPIPromiseFunction CreatePromiseFunction(JavascriptRegistration.JSAPIResultFunction function)
		{
			return ((Array arguments, IJavaScriptFunction success, IJavaScriptFunction failure) =>
			{
				// Captured on the calling thread so that results raised on other threads are sent
				// back to it. CurrentDispatcher creates a dispatcher if the thread has none.
				var dispatcher = System.Windows.Threading.Dispatcher.CurrentDispatcher;
				var callback = new ReturnValueCallback();
				// Invoke blocks the thread that calls OnSuccess or OnError until the dispatcher
				// has run the browser callback.
				callback.OnSuccessEvent += (value) => dispatcher.Invoke(() => AsyncExecute(success, new[] { value }));
				callback.OnErrorEvent += message => dispatcher.Invoke(() => AsyncExecute(failure, new object[] { message }));
			    
				try
				{
				   // The function may call OnSuccess or OnError later from another thread. If it
				   // throws, failure runs directly on this thread.
				   function(arguments, callback);
				}
				catch (Exception e)
				{
				   AsyncExecute(failure, new object[] { e.Message });
				}
			});
		}

      public static JSAPIAsyncPromiseFunction CreateAsyncPromiseFunction(JavascriptRegistration.JSAPIFunction function, JavascriptRegistration.ArgumentParserFunction argumentTransformer)
	   {
	      return ((Array arguments, IJavaScriptFunction success, IJavaScriptFunction failure) =>
	      {
	         Array transformedArguments;
	         try
	         {
	            // Parsing runs synchronously on the calling thread, so bad arguments fail before
	            // any task starts.
	            transformedArguments = argumentTransformer(arguments);
	         }
	         catch (Exception e)
	         {
               AsyncExecute(failure, new object[] { e.Message });
               // Returns an empty task so that callers always get a Task, even when parsing fails.
               return Task.Factory.StartNew(() => { });
	         }
	         
            // The function runs as a started task, and the continuation runs on the current
            // synchronization context. FromCurrentSynchronizationContext throws if the calling
            // thread has none.
            return Task.Factory.StartNew(CallFunction(function, transformedArguments))
			                .ContinueWith(HandleCallback(success, failure), TaskScheduler.FromCurrentSynchronizationContext());
	      });
	   }

	   private static Func<object> CallFunction(JavascriptRegistration.JSAPIFunction function, Array arguments)
	   {
         return () =>
		   {
			   object result = null;
			   function(arguments, ref result);
			   return result;
		   };
	   }

	   private static Action<Task<object>> HandleCallback(IJavaScriptFunction success, IJavaScriptFunction failure)
      {
         return (Task<object> t) =>
         {
            if (t.IsFaulted)
            {
               // A faulted task wraps the function's exception in an AggregateException, and the
               // first inner exception's message is reported.
               AsyncExecute(failure, new object[] { t.Exception.InnerException.Message });
               return;
            }
            // Success always gets a one-element array here, even for a null result, unlike the
            // synchronous path.
            AsyncExecute(success, new object[] { t.Result });
         };
      }

	   /// <summary>
	   /// Only COMException is caught and logged; any other exception reaches the caller.
	   /// </summary>
	   private static void AsyncExecute(BelreVo.Interop.Browser.IJavaScriptFunction jsFunction, object[] resultArray)
      {
	      try
	      {
            jsFunction.AsyncExecute(resultArray);
	      }
	      catch(System.Runtime.InteropServices.COMException ex)
	      {
			Log.Error("AsyncExecute failed", ex);
	      }
      }
   }

	/// <summary>
	/// Callback given to result functions: each outcome raises its event and then releases Wait.
	/// </summary>
	public class ReturnValueCallback : IReturnValueCallback
	{
		/// <summary>
		/// Both events start with empty handlers, so Invoke never meets a null event when nothing
		/// is attached.
		/// </summary>
		public event Action<object> OnSuccessEvent = delegate { };
		public event Action<string> OnErrorEvent = delegate { };

		/// <summary>
		/// A manual-reset event stays signalled once set, so every Wait after the first outcome
		/// returns at once.
		/// </summary>
		private readonly ManualResetEvent rvalExecuted = new ManualResetEvent(false);

		public void OnSuccess(object argument)
		{
			OnSuccessEvent.Invoke(argument);
			rvalExecuted.Set();
		}

		public void OnError(string msg)
		{
			OnErrorEvent.Invoke(msg);
			rvalExecuted.Set();
		}

		/// <summary>
		/// Has no timeout, so it waits indefinitely if neither OnSuccess nor OnError is ever
		/// called.
		/// </summary>
		public void Wait()
		{
			rvalExecuted.WaitOne();
		}
	}
}
