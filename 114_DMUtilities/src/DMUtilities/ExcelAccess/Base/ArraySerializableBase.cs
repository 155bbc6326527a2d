/*
 * Converts objects to and from flat object arrays, with one slot for each property tagged with
 * ArraySerializeIndexAttribute. The map from index to property is found by reflection once per
 * runtime type and kept in a static cache that all instances share. Subclasses do the actual reads
 * and writes for each index through GetPropertyValue and SetPropertyValue. The base class decides
 * which indexes exist, sizes the array and runs the finishing hooks.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using EvtaTra.Utilities;

namespace DMUtilities.ExcelAccess.Base
{
    public abstract class ArraySerializableBase: IArraySerializable
    {
        protected readonly DeserializedObjectWritableAccessChecker AccessChecker = new DeserializedObjectWritableAccessChecker ();
        //Type name to Dictionary separated by index
        private static readonly Dictionary<Type, Dictionary<int, PropertyInfo>> PropertyInfoCache= new Dictionary<Type, Dictionary<int, PropertyInfo>>();

        public Dictionary<int, PropertyInfo> GetArraySerializableProperties()
        {
            var typeIndex = GetType();
            if (PropertyInfoCache.ContainsKey(typeIndex))
                return PropertyInfoCache[typeIndex];
            var dic = new Dictionary<int, PropertyInfo>();

            // Only the first ArraySerializeIndexAttribute on a property counts, because of the
            // break below. A later property that claims an index already taken is logged and left
            // out, so the property met first keeps the slot.
            foreach (var property in GetType().GetProperties())
            foreach (var attribute in property.GetCustomAttributes(typeof(ArraySerializeIndexAttribute), false))
            {
                if (!(attribute is ArraySerializeIndexAttribute ar)) continue;
                var idx = ar.Index;
                if (dic.ContainsKey(idx))
                    Logger.LogWarning($"Multiple properties have same ArraySerializeIndexAttribute defined in {GetType().Name} - index: {idx}");
                else dic.Add(idx, property);
                break;

            }
            PropertyInfoCache.Add(typeIndex, dic);
            return dic;
        }

        public Array ToVariantArray()
        {
            var propertyDic = GetArraySerializableProperties();
            // The array length is one past the highest tagged index, and each property is
            // written at its own index.
            var length = 0;
            // Example: indexes 0, 2 and 5 give a length of 6, leaving slots 1, 3 and 4 null; with
            // no tagged properties the array is empty.
            foreach (var key in propertyDic.Keys) length = Math.Max(length, key + 1);
            var array = new object[length];
            foreach (var index in propertyDic.Keys)
            {
                var propertyValue = GetPropertyValue(index);
                OnSerializingArraySerializableProperty(index, propertyValue, array);
            }
            OnSerializingFinishing(array);
            return array;
        }

        protected bool FromVariantArray(Array array)
        {
            if(array is null)
            {
                Logger.LogWarning($"Failed to parse {GetType().Name} from array because the array is null.");
                return false;
            }
            try
            {
                var propertyDic = GetArraySerializableProperties();
                foreach (var index in propertyDic.Keys)
                {
                    var property = propertyDic[index];
                    var rawValue = array.GetValue(index);
                    // Null and DBNull cells leave the property at its current value instead of
                    // clearing it.
                    if(rawValue is null | rawValue is DBNull) continue;
                    OnDeserializingArraySerializableProperty(index, rawValue, property);
                }
                OnDeserializingFinishing();
                // Reached only when every property and the finishing hook succeeded; on an
                // exception, properties set before it stay set but the object is not marked as
                // deserialized.
                AccessChecker.MarkAsDeserialized();
                return true;
            }
            catch (Exception e)
            {
                Logger.LogWarning($"Failed to parse {GetType().Name} from array.",e);
                return false;
            }
        }

        /// <summary>
        /// The property argument is not used; the value goes unchanged through the subclass's
        /// index-based setter.
        /// </summary>
        protected void OnDeserializingArraySerializableProperty(int index, object rawValue, PropertyInfo property)
        {
            SetPropertyValue(index,rawValue);
        }

        /// <summary>
        /// Subclasses map each tagged index to its value; ToVariantArray calls this once per index.
        /// </summary>
        protected abstract object GetPropertyValue(int index);

        protected abstract void SetPropertyValue(int index, object value);

        protected void OnSerializingArraySerializableProperty(int index, object rawValue, Array array)
        {
            array.SetIArraySerializableValue(index, rawValue);
        }

        protected virtual void OnSerializingFinishing(Array resultArray)
        {
        }

        protected virtual void OnDeserializingFinishing()
        {
        }

        protected virtual void OnSerializingStarting()
        { }

        protected T ParseEnumIndex<T>(int index)
        {
            return ArraySerializableHelper.ParsePropertyEnumIndex<T>(index,this);
        }
        
    }

    [AttributeUsage(AttributeTargets.Property)]
    public class ArraySerializeIndexAttribute : Attribute
    {
        public readonly int Index;

        public ArraySerializeIndexAttribute(int index)
        {
            Index = index;
        }
    }

}
