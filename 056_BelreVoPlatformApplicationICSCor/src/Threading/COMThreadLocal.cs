/*
 * Per-thread value holder that remembers setup actions so they can be replayed on threads where
 * the value has not been created yet. AddAndRunAction records the action before running it, and
 * RunAction only runs it. Both first call ReinitializeComObject, and any exception from the action
 * is passed to CrashOnNewThread.
 */
using System;
using System.Collections.Generic;
using System.Threading;

namespace BelreVo.Platform.Application.ICS.Core.Threading
{
   public sealed class COMThreadLocal<T> : ThreadLocal<T>
   {
      private List<Action> _replayActions;
      public Action PostInit { get; private set; }

      public COMThreadLocal(Func<T> initFunc, Action postInit = null)
         : base(initFunc)
      {
         _replayActions = new List<Action>();
         this.PostInit = postInit;
      }

      public void ReinitializeComObject()
      {
         // IsValueCreated is per thread, so PostInit and then every recorded action, in the order
         // added, are replayed only on a thread whose value is still uncreated.
         if (!this.IsValueCreated)
         {
            if (PostInit != null)
               PostInit();
            Action[] replay;
            // The list is copied under the lock, so the actions run without holding it and other
            // threads can keep adding.
            lock (_replayActions)
               replay = _replayActions.ToArray();
            foreach (var a in replay)
            {
               a();
            }
         }
      }

      public void AddAndRunAction(Action action)
      {
         ReinitializeComObject();
         lock (_replayActions)
            _replayActions.Add(action);
         try
         {
            action.Invoke();
         }
         catch (Exception e)
         {
            e.CrashOnNewThread();
         }
      }

      public void RunAction(Action action)
      {
         ReinitializeComObject();
         try
         {
            action.Invoke();
         }
         catch (Exception e)
         {
            e.CrashOnNewThread();
         }
      }

      public TResult RunAction<TResult>(Func<TResult> func)
      {
         ReinitializeComObject();
         try
         {
            return func.Invoke();
         }
         catch (Exception e)
         {
            e.CrashOnNewThread();
         }
         // Reached only if CrashOnNewThread returns after handling the exception.
         return default(TResult);
      }


      public void ClearReplayActions()
      {
         lock (_replayActions)
            _replayActions.Clear();
      }
   }
}
