/*
 * Holds an event's handlers in one multicast delegate that is updated without locks, and drops
 * handlers whose WeakEventHandlerImpl target has lost its referent. The raise callback given to
 * the constructor decides how each handler is called, and the one-parameter subclass supplies a
 * plain call for EventHandler<TEventArgs>.
 */
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Core
{
   public class WeakAwareEvent<TEventHandler, TEventArgs>
      where TEventHandler : class
      where TEventArgs : EventArgs
   {
      /// <summary>
      /// Runs once per closed generic type. A handler type that does not return void and take
      /// (object, EventArgs-derived) makes the first use of that type fail.
      /// </summary>
      static WeakAwareEvent()
      {
         WeakEventHandler.ValidateEventHandlerType(typeof(TEventHandler));
      }
      public WeakAwareEvent(Action<TEventHandler, object, TEventArgs> raise)
      {
         Contract.Requires(raise != null);
         _Raise = raise;
      }
      public void Add(TEventHandler handler)
      {
         bool didSucceed = false;
         // Compare-and-swap loop: the combined delegate is stored only if no other thread replaced
         // _Handlers since it was read, and otherwise the loop retries with the newer list.
         do
         {
            var OriginalDelegate = _Handlers;
            var ExchangedDelegate = System.Threading.Interlocked.CompareExchange(ref _Handlers, Delegate.Combine(OriginalDelegate, handler as Delegate), OriginalDelegate);
            didSucceed = (object)ExchangedDelegate == (object)OriginalDelegate;
         } while (!didSucceed);
         Prune();
      }
      public void Remove(TEventHandler handler)
      {
         bool didSucceed = false;
         do
         {
            var OriginalDelegate = _Handlers;
            var ExchangedDelegate = System.Threading.Interlocked.CompareExchange(ref _Handlers, Delegate.Remove(OriginalDelegate, handler as Delegate), OriginalDelegate);
            didSucceed = (object)ExchangedDelegate == (object)OriginalDelegate;
         } while (!didSucceed);
         Prune();
      }
      public void Invoke(object sender, TEventArgs e)
      {
         TryInvoke(sender, e);
      }
      public bool TryInvoke(object sender, TEventArgs e)
      {
         // Stale handlers are removed first. The list is then read once, so handlers added or
         // removed during the raise do not affect this pass.
         Prune();
         var handlers = _Handlers;
         if (handlers == null)
            return false;
         foreach (var handler in handlers.GetInvocationList().Cast<TEventHandler>())
         {
            _Raise(handler, sender, e);
         }
         return true;
      }
      private void Prune()
      {
         var handlers = _Handlers;
         if (handlers == null) { return; }
         var invocationList = handlers.GetInvocationList();
         foreach (var handler in invocationList)
         {
            // Only wrapped handlers can be stale; a plain delegate never is, so it stays until it
            // is removed.
            if (IsStale(handler))
            {
               Remove(handler as TEventHandler);
            }
         }
      }
      private bool IsStale(Delegate handler)
      {
         WeakEventHandlerImpl impl = handler.Target as WeakEventHandlerImpl;
         return impl != null && !impl.IsAlive;
      }
      internal int Count { get { var handlers = _Handlers; return handlers == null ? 0 : handlers.GetInvocationList().Length; } }
      private Delegate _Handlers;
      private readonly Action<TEventHandler, object, TEventArgs> _Raise;
   }
   public class WeakAwareEvent<TEventArgs>
      : WeakAwareEvent<EventHandler<TEventArgs>, TEventArgs>
      where TEventArgs : EventArgs
   {
      public WeakAwareEvent()
         : base(delegate(EventHandler<TEventArgs> h, object s, TEventArgs e) { h(s, e); })
      {
      }
   }
}
