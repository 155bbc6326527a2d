/*
 * Holds a handler delegate through a WeakReference and forwards calls to it via a thunk that
 * restores the typed arguments.
 */
using System;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Core
{
   internal class WeakEventHandlerImpl
   {
      public WeakEventHandlerImpl(Delegate handler, Action<Delegate, object, object> thunk)
      {
         Contract.Requires(handler != null);
         Contract.Requires(thunk != null);
         _Ref = new WeakReference(handler);
         _Thunk = thunk;
      }
      public void Invoke(object p0, object p1)
      {
         // Target is read once into a local so the delegate cannot be collected between the null
         // check and the call. A collected handler makes Invoke do nothing.
         Delegate d = _Ref.Target as Delegate;
         if (d != null)
         {
            _Thunk(d, p0, p1);
         }
      }
      public bool IsAlive { get { return _Ref.IsAlive; } }
      private readonly WeakReference _Ref;
      private readonly Action<Delegate, object, object> _Thunk;
   }
}
