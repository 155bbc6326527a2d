/*
 * Wraps a TagEntry from the helpers namespace and exposes its Name and Value as strings, each read
 * once on first access and then served from the cache. A null result or any exception is stored as
 * a failure, so the Try methods return false and the properties yield null from then on.
 */
using System;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    public sealed class CachedTag : ICachedTag
    {
        private readonly TagEntry _element;
        /// <summary>
        /// 0 means unread, 1 means a non-null name was read, and 2 means null or an exception. The
        /// value state below follows the same rule, and neither state is ever reset.
        /// </summary>
        private byte _state_Name;
        private string _value_Name;
        private byte _state_Value;
        private string _value_Value;
        public CachedTag(TagEntry element)
        {
            _element = element;
        }
        public TagEntry Element
        {
            get { return _element; }
        }
        public bool TryGetName(out string value)
        {
            if (_state_Name == 0)
            {
                try
                {
                    // If this throws, the assignment is skipped and the name stays null.
                    _value_Name = TagDefinition.Name(_element);
                    _state_Name = _value_Name == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_Name = 2;
                }
                catch (Exception)
                {
                    _state_Name = 2;
                }
            }
            value = _value_Name;
            return _state_Name == 1;
        }
        public string Name
        {
            get
            {
                string __v;
                TryGetName(out __v);
                return __v;
            }
        }
        /// <summary>
        /// Reads the value independently of the name, so one can succeed while the other fails.
        /// </summary>
        public bool TryGetValue(out string value)
        {
            if (_state_Value == 0)
            {
                try
                {
                    _value_Value = TagDefinition.Value(_element);
                    _state_Value = _value_Value == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_Value = 2;
                }
                catch (Exception)
                {
                    _state_Value = 2;
                }
            }
            value = _value_Value;
            return _state_Value == 1;
        }
        public string Value
        {
            get
            {
                string __v;
                // The success flag is ignored; a failed read leaves the cached value null, and
                // that is returned.
                TryGetValue(out __v);
                return __v;
            }
        }

    }
}
