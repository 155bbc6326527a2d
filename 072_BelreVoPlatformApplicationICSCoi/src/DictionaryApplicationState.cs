/*
 * Keeps application state in a dictionary keyed by string. The typed Read converts stored values
 * where it can, and Dispose and Close do nothing, so the state needs no cleanup.
 */
namespace BelreVo.Platform.Application.ICS.Coi
{
    #region Using Directives

    using System;
    using System.Collections.Generic;
    using BelreVo.Platform.ApplicationInterface;

    #endregion

    #region IMPLEMENTATION NOTES

    // This is a basic IApplicationState implementation, exploiting the existing dictionary type.

    #endregion

    /// <summary>
    /// Represents application state as a dictionary.
    /// </summary>
    internal class DictionaryApplicationState : Dictionary<string, object>, IApplicationStateEnumerable
    {
        #region IApplicationStateEnumerable

        /// <inheritdoc/>
        public void Dispose()
        {
        }

        #endregion

        #region IApplicationState

        /// <inheritdoc/>
        public bool Read<T>(string key, out T value)
        {
            object valueAsObject;

            if (this.TryGetValue(key, out valueAsObject))
            {
                // A stored value whose runtime type is T or derives from it is cast directly. A
                // stored null fails this test and goes to the conversion branch.
                if (valueAsObject is T)
                {
                    value = (T)valueAsObject;
                    return true;
                }
                else
                {
                    // Otherwise Convert.ChangeType is tried: a stored string "42" read as int
                    // gives 42. Any exception, as from "abc" read as int or a null read as a value
                    // type, is caught and gives false with default(T).
                    try
                    {
                        value = (T)Convert.ChangeType(valueAsObject, typeof(T));
                        return true;
                    }
                    catch
                    {
                        value = default(T);
                        return false;
                    }
                }
            }

            // A missing key also returns false with default(T), so the return value alone doesn't
            // tell it apart from a failed conversion.
            value = default(T);
            return false;
        }

        /// <inheritdoc/>
        public bool Read(string key, out object value)
        {
            return this.TryGetValue(key, out value);
        }

        /// <inheritdoc/>
        public void Write(string key, object value)
        {
            // Indexer assignment adds or overwrites, so writing an existing key replaces its value
            // instead of throwing.
            this[key] = value;
        }

        /// <inheritdoc/>
        public void Close()
        {
            // This is a no-op in this implementation.
        }

        #endregion

    }
}
