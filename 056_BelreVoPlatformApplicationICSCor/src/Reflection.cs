/*
 * Returns a type's default value at runtime: null for reference types, and for value types an
 * instance made by the parameterless activator and cached per type in a concurrent dictionary.
 */
namespace BelreVo.Platform.Application.ICS.Core
{
    using System;
    using System.Collections.Concurrent;
    using System.Diagnostics.Contracts;

    public static class Reflection
    {
        private static readonly ConcurrentDictionary<Type, object> _DefaultValues = new ConcurrentDictionary<Type, object>();

        public static object GetDefaultValue(this Type type)
        {
            Contract.Requires(type != null);

            if (!type.IsValueType)
                return null;

            object value;
            // Two threads may both miss and create an instance; the indexer keeps the last one
            // written.
            if (!_DefaultValues.TryGetValue(type, out value))
            {
                value = Activator.CreateInstance(type);
                _DefaultValues[type] = value;
            }
            return value;
        }
    }
}
