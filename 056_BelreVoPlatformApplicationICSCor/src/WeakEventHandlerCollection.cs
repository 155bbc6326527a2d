/*
 * Per-owner map from a strong handler delegate to its weak wrapper, so repeated wraps of an equal
 * delegate reuse one WeakEventHandlerImpl.
 */
using System;
using System.Collections.Concurrent;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Core
{
   internal class WeakEventHandlerCollection
   {
      public WeakEventHandlerCollection()
      {
         _StrongToWeakMap = new ConcurrentDictionary<Delegate, WeakEventHandlerImpl>();
      }
      public WeakEventHandlerImpl GetOrCreate<TEventHandler>(TEventHandler handler, Action<Delegate, object, object> thunk)
      {
         Delegate h = handler as Delegate;
         WeakEventHandlerImpl Impl = null;
         // A miss creates the wrapper with the given thunk and stores it. A hit returns the stored
         // wrapper and ignores the thunk passed now.
         if (!_StrongToWeakMap.TryGetValue(h, out Impl))
         {
            _StrongToWeakMap[h] = Impl = new WeakEventHandlerImpl(h, thunk);
         }
         return Impl;
      }
      private readonly ConcurrentDictionary<Delegate, WeakEventHandlerImpl> _StrongToWeakMap;
   }
}
