/*
 * Converts VBA collections returned over COM into .NET lists of objects or strings. Each
 * conversion has two overloads: one enumerates a Microsoft.VisualBasic Collection, the other casts
 * an untyped object to the interop VBA Collection and reads it by index. Every method logs and
 * returns null on failure instead of throwing, so callers must handle null.
 */
using System;
using System.Collections;
using System.Collections.Generic;

using BelreVo.Interop.VBA;
using BelreVo.TaskPane.Lib;

using VB = Microsoft.VisualBasic;

namespace BelreVo.TaskPane.RalroMex
{
    public static class Utilities
    {
        public static List<object> ConvertVbaCollectionToObjectList(VB.Collection vbaCollection)
        {
            try
            {
                var objectList = new List<object>();
                foreach (object item in ((IEnumerable)vbaCollection))
                {
                    objectList.Add(item);
                }

                return objectList;
            }
            catch (Exception exc)
            {
                TPLogger.Error(exc);
                return null;
            }
        }

        public static List<object> ConvertVbaCollectionToObjectList(object vbaCollection)
        {
            try
            {
                var collection = vbaCollection as BelreVo.Interop.VBA.Collection;
                if (collection == null)
                {
                    TPLogger.Error(@"Collection does not match the type VBA.Collection; aborting",
                        null);
                    return null;
                }

                var objectList = new List<object>();
                // VBA collections are 1-based, so the loop runs from 1 to Count inclusive; for
                // Count 3 it reads items 1, 2 and 3, and an empty collection yields an empty list.
                for (int i = 1; i <= collection.Count(); i++)
                {
                    // Item takes its index by reference as an object, so the int is boxed into a
                    // local first.
                    object item = i;
                    objectList.Add(collection.Item(ref item));
                }

                return objectList;
            }
            catch (Exception exc)
            {
                TPLogger.Error(exc);
                return null;
            }
        }

        public static List<string> ConvertVbaCollectionToStringList(VB.Collection vbaCollection)
        {
            try
            {
                var objectList = new List<string>();
                // The foreach casts each element to string, so a non-string element throws and the
                // whole call returns null, while null elements are skipped.
                foreach (string item in ((IEnumerable)vbaCollection))
                {
                    if (item != null)
                    {
                        objectList.Add(item);
                    }
                }

                return objectList;
            }
            catch (Exception exc)
            {
                TPLogger.Error(exc);
                return null;
            }
        }

        public static List<string> ConvertVbaCollectionToStringList(object vbaCollection)
        {
            try
            {
                var collection = vbaCollection as BelreVo.Interop.VBA.Collection;
                if (collection == null)
                {
                    TPLogger.Error(@"Collection does not match the type VBA.Collection; aborting",
                        null);
                    return null;
                }

                var objectList = new List<string>();
                for (int i = 1; i <= collection.Count(); i++)
                {
                    object item = i;
                    // Unlike the enumerating overload, items go through ToString, so non-string
                    // items are kept as text, but a null item throws and the call returns null.
                    objectList.Add(collection.Item(ref item).ToString());
                }

                return objectList;
            }
            catch (Exception exc)
            {
                TPLogger.Error(exc);
                return null;
            }
        }
    }
}
