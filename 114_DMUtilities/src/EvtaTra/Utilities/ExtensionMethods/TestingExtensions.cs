using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Collections;
using System.Diagnostics;
using Microsoft.VisualBasic;

namespace EvtaTra.Utilities.ExtensionMethods
{
    public static class TestingExtensions
    {
        /// <summary>
        /// Convenience - enumerates the collection into a comma-separated string
        /// </summary>
        public static void PrintCollection(this Collection target)
        {
            if (target == null) return;
            if (target.Count == 0) return;
            target.Cast<object>().Aggregate("", (current, value) => current + (value + ","));
        }

        /// <summary>
        /// Convenience - enumerates the collection into a comma-separated string
        /// </summary>
        public static void PrintCollection(this IEnumerable target)
        {
            if (target == null) return;
            target.Cast<object>().Aggregate("", (current, value) => current + (value + ","));
        }


        /// <summary>
        /// A method for comparing two enumerations for beginning-to-end equality
        /// 
        /// http://stackoverflow.com/questions/7226849/c-enumerable-sequenceequal-does-not-compare-a-collection-of-classes
        /// </summary>
        public static bool IsMemberwiseEqual_Generic<T>(this IEnumerable<T> a1, IEnumerable<T> a2)
        {
            if (ReferenceEquals(a1, a2))
                return true;

            if (a1 == null || a2 == null)
                return false;

            var enumerator1 = a1.GetEnumerator();
            var enumerator2 = a2.GetEnumerator();

            while (enumerator1.MoveNext())
            {
                if (!enumerator2.MoveNext() || !EqualityComparer<T>.Default.Equals(enumerator1.Current, enumerator2.Current))
                    return false;
            }
            if (enumerator1.MoveNext() || enumerator2.MoveNext())
                return false;
            return true;
        }

        /// <summary>
        /// A method for comparing two enumerations for beginning-to-end equality
        /// </summary>
        public static bool IsMemberwiseEqual(this System.Collections.IEnumerable a1, System.Collections.IEnumerable a2)
        {
            if (ReferenceEquals(a1, a2))
                return true;

            if (a1 == null || a2 == null)
                return false;

            var enumerator1 = a1.GetEnumerator();
            var enumerator2 = a2.GetEnumerator();

            while (enumerator1.MoveNext())
            {
                if (!enumerator2.MoveNext())
                    return false;
                if (enumerator1.Current is System.Collections.IEnumerable && enumerator2.Current is System.Collections.IEnumerable)
                {
                    //if we are enumerating enumerables, just call ourselves
                    if (!IsMemberwiseEqual(enumerator1.Current as System.Collections.IEnumerable, enumerator2.Current as System.Collections.IEnumerable))
                        return false;

                }
                else
                {
                    //if we are here, we are just testing apples to apples, null is always equal to null
                    if (enumerator1.Current == null && enumerator2.Current != null)
                        return false;
                    else if (enumerator1.Current != null && enumerator2.Current == null)
                        return false;
                    if (enumerator1.Current == null && enumerator2.Current == null)
                        continue;
                    //null is not equality, so this is safe
                    else if (!enumerator1.Current.Equals(enumerator2.Current))
                        return false;
                }
            }
            if (enumerator1.MoveNext() || enumerator2.MoveNext())
                return false;
            return true;
        }




        /// <summary>
        /// A method for comparing two enumerations for beginning-to-end equality
        /// </summary>
        public static void AssertIsMemberwiseEqual(this System.Collections.IEnumerable a1, System.Collections.IEnumerable a2)
        {
            if (ReferenceEquals(a1, a2))
                return;

            var enumerator1 = a1.GetEnumerator();
            var enumerator2 = a2.GetEnumerator();

            int currentIndex = 0;

            while (enumerator1.MoveNext())
            {
                if (!enumerator2.MoveNext())
                {
                    Debug.Fail("Enumerations differ in length");
                    return;
                }
                if (enumerator1.Current is System.Collections.IEnumerable && enumerator2.Current is System.Collections.IEnumerable)
                {
                    //if we are enumerating enumerables, just call ourselves
                    if (!IsMemberwiseEqual(enumerator1.Current as System.Collections.IEnumerable, enumerator2.Current as System.Collections.IEnumerable))
                        Debug.Fail("Nested enumerations differ");

                }
                else
                {
                    //if we are here, we are just testing apples to apples, null is always equal to null
                    if (enumerator1.Current == null && enumerator2.Current != null)
                        Debug.Fail("Only the first item is null");
                    else if (enumerator1.Current != null && enumerator2.Current == null)
                        Debug.Fail("Only the second item is null");
                    if (enumerator1.Current == null && enumerator2.Current == null)
                        continue;
                    //null is not equality, so this is safe
                    else if (!enumerator1.Current.Equals(enumerator2.Current))
                        Debug.Fail("Items differ");
                }
                currentIndex += 1;
            }




            if (enumerator1.MoveNext() || enumerator2.MoveNext())
                Debug.Fail("Enumerations differ in length");
        }






        public static Microsoft.VisualBasic.Collection ToCollection(this IEnumerable a)
        {
            if (a == null)
                return null;

            var vbCollection = new Microsoft.VisualBasic.Collection();
            var e = a.GetEnumerator();
            while (e.MoveNext())
            {
                vbCollection.Add(e.Current);
            }

            return vbCollection;

        }


        /// <summary>
        /// Determines whether the supposed caller is from Native (C++?) code or is from the RuntimeMethodHandle class which likely indicates late binding
        /// </summary>
        [MethodImpl(MethodImplOptions.NoInlining)]
        public static bool IsCallerFromNativeOrLateBinding()
        {
            var frame = new StackFrame(2);
            MethodBase method = frame.GetMethod();

            if (method == null)
            {
                return true;
            }

            var type = method.DeclaringType;
            if (type == null)
            {
                return true;
            }

            if (type == typeof(RuntimeMethodHandle))
            {
                return true;
            }

            return false;
        }
    }
}
