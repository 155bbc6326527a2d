/*
 * Converts script objects into .NET structures by walking their keys and recursing into any value
 * that is itself a script object. The dictionary forms share one helper that is given the
 * conversion to apply to nested objects. The array form builds a two-column table with one key and
 * value row per key.
 */
using BelreVo.Platform.ApplicationInterface;
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.Interop.Browser
{
    public static class IJavaScriptObjectExtensions
    {
        private const int KeysArrayIndex = 0;
        private const int ValuesArrayIndex = 1;

        private static Dictionary<string, object> JavascriptObjectToIDictionaryHelper(IJavaScriptObject current, Func<IJavaScriptObject, IDictionary<string, object>> conversionFunction)
        {
            // Keys that are not strings are dropped by OfType, so they never appear in the result.
            return current.GetKeys().OfType<string>().ToDictionary(key => key, key =>
            {
                object value = current.GetValue(key);
                IJavaScriptObject jsObject = value as IJavaScriptObject;
                if (jsObject == null)
                {
                    return value;
                }
                // Nested objects are converted with the same function, which gives a nested
                // dictionary or a nested application state.
                return (object)conversionFunction(jsObject);
            });
        }

        public static Dictionary<string, object> ToDictionary(this IJavaScriptObject obj)
        {
            return JavascriptObjectToIDictionaryHelper(obj, ToDictionary);
        }

        public static ComponentApplicationState ToComponentApplicationState(this IJavaScriptObject obj)
        {
            return new ComponentApplicationState(JavascriptObjectToIDictionaryHelper(obj, ToComponentApplicationState));
        }

        public static object[,] ToArrayOfArrays(this IJavaScriptObject obj)
        {
            Array keys = obj.GetKeys();
            // One row per key, with column 0 holding the key and column 1 the value. For example,
            // keys a and b give a 2x2 array with rows {a, value of a} and {b, value of b}.
            var arrayOfArrays = new object[keys.Length, 2];

            for (int i = 0; i < keys.Length; i++)
            {
                string key = keys.GetValue(i) as string;
                object value = obj.GetValue(key);
                IJavaScriptObject jsObject = value as IJavaScriptObject;
                if (jsObject != null)
                {
                    value = jsObject.ToArrayOfArrays();
                }
                arrayOfArrays[i, KeysArrayIndex] = key;
                arrayOfArrays[i, ValuesArrayIndex] = value;
            }

            return arrayOfArrays;
        }
    }
}
