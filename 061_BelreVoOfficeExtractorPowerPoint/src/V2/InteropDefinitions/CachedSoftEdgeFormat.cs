/*
 * Wraps one soft edge format and lazily reads its Type and Radius through
 * SoftEdgeFormatDefinition, each at most once. Both use the same state codes as the other cached
 * wrappers: 0 unread, 1 value present, 2 null or failed.
 */
using System;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.InteropDefinitions;
using Microsoft.Office.Core;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    public sealed class CachedSoftEdgeFormat : ICachedSoftEdgeFormat
    {
        private readonly SoftEdgeFormat _element;

        /// <summary>
        /// Stays 0 until Type is first requested; 2 also covers a thrown exception, after which
        /// Type is never read again.
        /// </summary>
        private byte _state_Type;
        private SoftEdgeType? _value_Type;

        private byte _state_Radius;
        private float? _value_Radius;

        public CachedSoftEdgeFormat(SoftEdgeFormat element)
        {
            _element = element;
        }

        public SoftEdgeFormat Element
        {
            get { return _element; }
        }

        public bool TryGetType(out SoftEdgeType? value)
        {
            if (_state_Type == 0)
            {
                try
                {
                    _value_Type = SoftEdgeFormatDefinition.Type(_element);
                    // A null enum result marks the property as missing rather than read.
                    _state_Type = _value_Type.HasValue ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Type = 2; }
                catch (Exception) { _state_Type = 2; }
            }
            value = _value_Type;
            return _state_Type == 1;
        }

        /// <summary>
        /// Null here means the type read returned null or threw; the success flag from TryGetType
        /// is dropped.
        /// </summary>
        public SoftEdgeType? Type
        {
            get { TryGetType(out var __value); return __value; }
        }

        public bool TryGetRadius(out float? value)
        {
            if (_state_Radius == 0)
            {
                try
                {
                    _value_Radius = SoftEdgeFormatDefinition.Radius(_element);
                    _state_Radius = _value_Radius.HasValue ? (byte)1 : (byte)2;
                }
                catch (System.Runtime.InteropServices.COMException) { _state_Radius = 2; }
                catch (Exception) { _state_Radius = 2; }
            }
            value = _value_Radius;
            return _state_Radius == 1;
        }

        public float? Radius
        {
            get { TryGetRadius(out var __value); return __value; }
        }
    }
}
