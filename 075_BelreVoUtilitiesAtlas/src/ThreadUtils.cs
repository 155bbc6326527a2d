/*
 * Threading helpers. One makes sure the current thread has a usable SynchronizationContext.
 * Another pumps pending dispatcher work in a nested frame. The last two control where
 * continuations and cancellation callbacks run, keeping them off the caller's thread.
 */
using System;
using System.Diagnostics;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Windows.Threading;

namespace BelreVo.Utilities.Atlas
{
  public static class ThreadUtils
  {
    public static void ValidateCurrentSynchronizationContext()
    {
      // An exact base SynchronizationContext, as opposed to a subclass, posts work to the thread
      // pool instead of back to this thread, so it is cleared here.
      if (SynchronizationContext.Current != null && SynchronizationContext.Current.GetType() == typeof(SynchronizationContext))
      {
        SynchronizationContext.SetSynchronizationContext(null);
        Log.Info("SynchronizationContext has been reset");
      }

      if (SynchronizationContext.Current != null)
      {
        return;
      }

      // Creating a WinForms Control installs a WindowsFormsSynchronizationContext on this thread
      // when none is present, given the default AutoInstall setting. The control itself is
      // disposed at once.
      using (var control = new Control())
      {
      }
    }
    
    public static void DoEvents()
    {
      try
      {
        var frame = new DispatcherFrame(true);
        // The Background-priority callback runs only after work queued at higher priorities, and
        // it ends the frame. PushFrame runs a nested loop until then, so everything queued ahead
        // of the callback gets processed.
        Dispatcher.CurrentDispatcher.BeginInvoke(DispatcherPriority.Background, new SendOrPostCallback(delegate (object arg)
        {
          var f = arg as DispatcherFrame;
          if (f != null) f.Continue = false;
        }), frame);
        TryPushFrame(frame);
      }
      catch (Exception)
      {
        // ignored
      }
    }

    [DebuggerStepThrough]
    private static void TryPushFrame(DispatcherFrame frame)
    {
      try
      {
        Dispatcher.PushFrame(frame);
      }
      catch
      {
        // ignored
      }
    }

    public static TaskCompletionSource<T> CreateSafeTaskCompletionSource<T>()
    {
      // Without this option, awaiting code could run synchronously inside SetResult on whichever
      // thread completes the task.
      return new TaskCompletionSource<T>(TaskCreationOptions.RunContinuationsAsynchronously);
    }

    /// <summary>
    /// Allows safe cancellation on another thread by switching the code onto the thread pool
    /// </summary>
    public static void SafeCancelAsync(this CancellationTokenSource source)
    {
      if (source?.IsCancellationRequested == true)
       return;
      // Cancel runs registered callbacks synchronously. Running it through Task.Run keeps those
      // callbacks off the caller's thread, and the caller does not wait for them.
      Task.Run(() => source.Cancel());
    }
  }
}
