/*
 * Wraps event handler delegates in WeakEventHandlerImpl, which holds the real handler only through
 * a weak reference. Each Wrap overload splits a multicast delegate into its parts, wraps each
 * part, and recombines the results. A single delegate is looked up or added in the owner's
 * WeakEventHandlers collection, together with a thunk that casts the arguments back to the
 * handler's types. The returned delegate points at the impl's Invoke, so the impl is its target,
 * which is how WeakAwareEvent recognizes and prunes dead entries.
 */
using System;
using System.Collections.Concurrent;
using System.ComponentModel;
using System.Collections.Specialized;
using System.Linq;
using System.Reflection;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Core
{
   public static class WeakEventHandler
   {
      private static MethodInfo HandlerImplInvoke
      {
         get
         {
            // Looked up by reflection on first use and then reused by the generic Wrap.
            if (_HandlerImplInvoke == null)
            {
               _HandlerImplInvoke = typeof(WeakEventHandlerImpl).GetMethod("Invoke");
            }
            return _HandlerImplInvoke;
         }
      }
      private static MethodInfo _HandlerImplInvoke;
      /// <summary>
      /// Accepts only delegate types whose Invoke returns void and takes an object followed by an
      /// EventArgs-derived argument. For example, EventHandler&lt;PropertyChangedEventArgs&gt;
      /// passes, while Func&lt;object, EventArgs, bool&gt; fails on its return type.
      /// </summary>
      internal static void ValidateEventHandlerType(Type type)
      {
         if (!typeof(Delegate).IsAssignableFrom(type))
         {
            throw new InvalidOperationException(type + " is not a delegate type");
         }
         var TargetMethod = type.GetMethod("Invoke");
         var Parameters = TargetMethod.GetParameters();
         if (TargetMethod.ReturnType != typeof(void)
          || Parameters == null
          || Parameters.Length != 2
          || Parameters[0].ParameterType != typeof(object)
          || !typeof(EventArgs).IsAssignableFrom(Parameters[1].ParameterType))
         {
            throw new InvalidOperationException(type + " is not an event handler type");
         }
      }
      public static TEventHandler Wrap<TEventHandler>
      (
         ObservableBase owner,
         TEventHandler h
      ) where TEventHandler : class
      {
         ValidateEventHandlerType(typeof(TEventHandler));

         if (owner == null)
         {
            throw new ArgumentNullException("owner");
         }

         if (h == null)
         {
            throw new ArgumentNullException("h");
         }

         var handler = h as Delegate;
         // A multicast input is wrapped member by member, so each part gets its own weak entry and
         // can be collected independently.
         if (handler.GetInvocationList().Length > 1)
         {
            return WrapMulticast(h, x => Wrap(owner, x));
         }

         // The collection returns the existing impl for an equal delegate, and delegates are equal
         // when their target and method match. Wrapping the same handler twice therefore gives
         // equal wrappers, so a later removal with a fresh wrap finds the subscription.
         WeakEventHandlerImpl impl = owner.WeakEventHandlers.GetOrCreate(h, DynamicEventHandlerThunk);
         // Binds impl.Invoke(object, object) to the requested handler type, relying on its
         // parameters accepting the handler's reference-typed arguments.
         return Delegate.CreateDelegate(typeof(TEventHandler), impl, HandlerImplInvoke) as TEventHandler;
      }
      private static void DynamicEventHandlerThunk(Delegate d, object p0, object p1)
      {
         // Late-bound call used for arbitrary handler types, where no compile-time cast is
         // available.
         d.DynamicInvoke(p0, p1);
      }
      public static EventHandler Wrap(ObservableBase owner, EventHandler h)
      {
         Contract.Requires(owner != null);
         Contract.Requires(h != null);

         if (h.GetInvocationList().Length > 1)
         {
            return WrapMulticast(h, x => Wrap(owner, x));
         }
         else
         {
            // Known handler types use a thunk with direct casts instead of DynamicInvoke.
            return new EventHandler(owner.WeakEventHandlers.GetOrCreate(h, EventHandlerThunk).Invoke);
         }
      }
      private static void EventHandlerThunk(Delegate d, object p0, object p1)
      {
         ((EventHandler)d)(p0, (EventArgs)p1);
      }
      public static EventHandler<TEventArgs> Wrap<TEventArgs>(ObservableBase owner, EventHandler<TEventArgs> h)
         where TEventArgs : EventArgs
      {
         Contract.Requires(owner != null);
         Contract.Requires(h != null);

         if (h.GetInvocationList().Length > 1)
         {
            return WrapMulticast(h, x => Wrap(owner, x));
         }
         else
         {
            return new EventHandler<TEventArgs>(owner.WeakEventHandlers.GetOrCreate(h, EventHandlerThunk<TEventArgs>).Invoke);
         }
      }
      private static void EventHandlerThunk<TEventArgs>(Delegate d, object p0, object p1)
         where TEventArgs : EventArgs
      {
         ((EventHandler<TEventArgs>)d)(p0, (TEventArgs)p1);
      }
      public static PropertyChangedEventHandler Wrap(ObservableBase owner, PropertyChangedEventHandler h)
      {
         Contract.Requires(owner != null);
         Contract.Requires(h != null);

         if (h.GetInvocationList().Length > 1)
         {
            return WrapMulticast(h, x => Wrap(owner, x));
         }
         else
         {
            return new PropertyChangedEventHandler(owner.WeakEventHandlers.GetOrCreate(h, PropertyChangedEventHandlerThunk).Invoke);
         }
      }
      private static void PropertyChangedEventHandlerThunk(Delegate d, object p0, object p1)
      {
         ((PropertyChangedEventHandler)d)(p0, (PropertyChangedEventArgs)p1);
      }
      public static PropertyChangingEventHandler Wrap(ObservableBase owner, PropertyChangingEventHandler h)
      {
         Contract.Requires(owner != null);
         Contract.Requires(h != null);

         if (h.GetInvocationList().Length > 1)
         {
            return WrapMulticast(h, x => Wrap(owner, x));
         }
         else
         {
            return new PropertyChangingEventHandler(owner.WeakEventHandlers.GetOrCreate(h, PropertyChangingEventHandlerThunk).Invoke);
         }
      }
      private static void PropertyChangingEventHandlerThunk(Delegate d, object p0, object p1)
      {
         ((PropertyChangingEventHandler)d)(p0, (PropertyChangingEventArgs)p1);
      }
      public static NotifyCollectionChangedEventHandler Wrap(ObservableBase owner, NotifyCollectionChangedEventHandler h)
      {
         Contract.Requires(owner != null);
         Contract.Requires(h != null);

         if (h.GetInvocationList().Length > 1)
         {
            return WrapMulticast(h, x => Wrap(owner, x));
         }
         else
         {
            return new NotifyCollectionChangedEventHandler(owner.WeakEventHandlers.GetOrCreate(h, NotifyCollectionChangedEventHandlerThunk).Invoke);
         }
      }
      private static void NotifyCollectionChangedEventHandlerThunk(Delegate d, object p0, object p1)
      {
         ((NotifyCollectionChangedEventHandler)d)(p0, (NotifyCollectionChangedEventArgs)p1);
      }
      private static TEventHandler WrapMulticast<TEventHandler>(TEventHandler handler, Func<TEventHandler, TEventHandler> makeWeakHandler)
         where TEventHandler : class
      {
         var handlers = (handler as Delegate).GetInvocationList();
         // Each part is wrapped through the caller's function, and the results are combined back,
         // in invocation order, into one delegate of the same type.
         return Delegate.Combine(handlers.Select(h => makeWeakHandler(h as TEventHandler)).Cast<Delegate>().ToArray()) as TEventHandler;
      }
   }
}
