/*
 * Wraps a PowerPoint TableStyle and reads its Id and Name lazily, once each, keeping the result
 * for every later call. A null result and an exception both leave the state at 2, after which the
 * Try methods return false and the properties return null without calling interop again.
 */
using System;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    public sealed class CachedTableStyle : ICachedTableStyle
    {
        private readonly TableStyle _element;
        /// <summary>
        /// 0 means unread, 1 means a non-null string was read, and 2 means null came back or the
        /// call threw. Only null counts as missing, and the name state works the same way.
        /// </summary>
        private byte _state_Id;
        private string _value_Id;
        private byte _state_Name;
        private string _value_Name;
        public CachedTableStyle(TableStyle element)
        {
            _element = element;
        }
        public TableStyle Element
        {
            get { return _element; }
        }
        public bool TryGetId(out string value)
        {
            if (_state_Id == 0)
            {
                try
                {
                    _value_Id = TableStyleDefinition.Id(_element);
                    _state_Id = _value_Id == null ? (byte)2 : (byte)1;
                }
                catch (System.Runtime.InteropServices.COMException)
                {
                    _state_Id = 2;
                }
                catch (Exception)
                {
                    _state_Id = 2;
                }
            }
            value = _value_Id;
            return _state_Id == 1;
        }
        public string Id
        {
            get
            {
                string __v;
                // The success flag is ignored; after a failure the cached string is null.
                TryGetId(out __v);
                return __v;
            }
        }
        public bool TryGetName(out string value)
        {
            if (_state_Name == 0)
            {
                try
                {
                    _value_Name = TableStyleDefinition.Name(_element);
                    // A throw skips the assignment, so the name stays null and the state becomes
                    // 2.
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

    }
}
