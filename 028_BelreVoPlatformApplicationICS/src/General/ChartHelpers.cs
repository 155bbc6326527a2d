using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Interop.WelleDorUnicode;
using JetBrains.Annotations;

namespace BelreVo.Platform.Application.ICS.General
{
    public class ChartHelpers
    {
        [Pure]
        public static bool IsBatchFlags(SetFlags flags)
        {
            // This is an exact match against single flag values, so a value that combines a batch
            // flag with any other bit returns false.
            return (flags == SetFlags.SET_BATCH_FLAG ||
                    flags == SetFlags.SET_APPBATCH_FLAG ||
                    flags == SetFlags.SET_ROOT_BATCH_FLAG ||
                    flags == SetFlags.SET_PROP_BATCH_FLAG);
        }

        /// <summary>
        /// Casts things that MUST be a list of objects (object[]) into proper .NET types. Works like magic.
        /// </summary>
        /// <param name="obj">The object to cast.</param>
        /// <returns>The cast value.</returns>
        public static T MagicCast<T>(Object obj)
        {
            if (obj == null) return default(T);
            Type ieT = null;
            // This checks whether T is itself an IEnumerable<> of some element type, by comparing
            // the generic type name only and ignoring the type argument.
            if (typeof(T).Name == typeof(IEnumerable<Object>).Name)
            {
                ieT = typeof(T);
            }
            else
            {
                ieT = typeof(T).GetInterface(typeof(IEnumerable<Object>).Name);
            }
            object[] asArray = obj as object[];
            // A string target always uses ToString, even when obj is an array.
            if (typeof(T) == typeof(String)) return (T)(object)obj.ToString();
            if (asArray == null)
            {
                // ComVariant currently only stores doubles and strings; this means that int and DateTime
                // are never returned
                if (typeof(T).IsGenericType && typeof(T).GetGenericTypeDefinition() == typeof(Nullable<>))
                {
                    // For a Nullable<T> target, the value is converted to the underlying type and
                    // then wrapped, because Convert.ChangeType cannot target Nullable directly.
                    return (T)Activator.CreateInstance(typeof(T), Convert.ChangeType(obj, typeof(T).GetGenericArguments()[0]));
                }
                return (T)Convert.ChangeType(obj, typeof(T));
            }
            else if (ieT != null)
            {
                Type elementType = ieT.GetGenericArguments()[0];

                // This builds an array typed to the element type; CopyTo throws if any element
                // cannot be stored as that type.
                var converted = Activator.CreateInstance(elementType.MakeArrayType(), asArray.Length);
                asArray.CopyTo((Array)converted, 0);

                if (typeof(T).IsArray || typeof(T).IsAssignableFrom(converted.GetType()))
                {
                    return (T)converted;
                }

                var genIeT = typeof(IEnumerable<Object>).GetGenericTypeDefinition().MakeGenericType(elementType);

                // If there's a constructor that takes an IEnumerable<elementType>, so use that
                if (typeof(T).GetConstructors().Where(c => c.GetParameters().Length == 1 && genIeT.IsAssignableFrom(c.GetParameters()[0].ParameterType)).Any())
                {
                    return (T)Activator.CreateInstance(typeof(T), converted);
                }
            }
            // This is reached when the array cannot be turned into T by array assignment or by a
            // matching constructor.
            throw new NotImplementedException();
        }
    }
}
