/*
 * Forwards dynamic method calls to a wrapped object by reflection. Each call searches the wrapped
 * object's public methods for the first one whose name, argument count and argument types fit, and
 * invokes it with the given arguments. If the invoked method throws, its own exception is
 * rethrown. If no method fits, the call falls through to DynamicObject's default, which reports
 * failure.
 */
using System;
using System.Dynamic;
using System.Reflection;
using System.Runtime.ExceptionServices;

namespace OMSAPIs.WelleliaInterop
{
    public class InvokeWrapper : DynamicObject
    {
        object wrap_obj;

        public InvokeWrapper(object WrapperObj)
        {
            wrap_obj = WrapperObj;
        }

        public override bool TryInvokeMember(InvokeMemberBinder binder, object[] args, out object result)
        {
            Type t = wrap_obj.GetType();

            // GetMethods lists public instance and static methods, inherited ones included; the
            // first overload that fits wins.
            foreach (MethodInfo m in t.GetMethods())
            {
                if (m.Name != binder.Name)
                    continue;

                ParameterInfo[] ps = m.GetParameters();
                if (args.Length != ps.Length)
                    continue;


                bool param_matches = true;
                for (int i=0; i < ps.Length; i++)
                {
                    // Null fits reference or Nullable parameters only, so null for int fails while
                    // null for int? passes; otherwise the runtime type must be assignable, so an
                    // int argument does not match a long parameter.
                    if (args[i] == null
                        ? ps[i].ParameterType.IsValueType && Nullable.GetUnderlyingType(ps[i].ParameterType) == null
                        : !ps[i].ParameterType.IsAssignableFrom(args[i].GetType()))
                    {
                        param_matches = false;
                        break;
                    }
                }

                if (param_matches)
                {
                    if (!object.ReferenceEquals(null, m))
                    {
                        try
                        {
                            result = m.Invoke(wrap_obj, args);
                        }
                        catch (TargetInvocationException e) when (e.InnerException != null)
                        {
                            // On failure the wrapped method's own exception reaches the caller.
                            ExceptionDispatchInfo.Capture(e.InnerException).Throw();
                            // Unreachable after Throw; it lets the catch end without assigning
                            // result.
                            throw;
                        }

                        return true;    // done!
                    }

                    return base.TryInvokeMember(binder, args, out result);
                }
            }

            // No method fits, so the base returns false and the dynamic binder raises its own
            // error.
            return base.TryInvokeMember(binder, args, out result);
        }
    }
}
