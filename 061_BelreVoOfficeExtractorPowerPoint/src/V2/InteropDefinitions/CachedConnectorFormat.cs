/*
 * Wraps an Office interop ConnectorFormat and memoizes the connector type, the begin and end
 * connection flags and site numbers, and the shape at each end. Each value slot keeps a byte state
 * and calls ConnectorFormatDefinition on first request. The state is 0 when unread, 1 when a value
 * was found, and 2 for a null, an empty Nullable or an exception. The two shape properties add a
 * second layer: they call the matching TryGet method once and wrap a found native Shape in a
 * CachedShape. They keep that wrapper, so repeated gets return the same object. Reading a shape
 * property triggers the raw shape read if it has not yet run.
 */
using System;
using System.Runtime.InteropServices;
using Microsoft.Office.Interop.PowerPoint;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Utilities;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    public sealed class CachedConnectorFormat : ICachedConnectorFormat
    {
        /// <summary>
        /// Set once by the constructor; all reads go through this element.
        /// </summary>
        private readonly ConnectorFormat _element;
        private byte _state_Type;
        /// <summary>
        /// Holds the Core.Schema.Enums ConnectorType rather than an interop enum, as an empty
        /// Nullable until a read succeeds.
        /// </summary>
        private System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.ConnectorType> _value_Type;
        private byte _state_BeginConnected;
        private System.Nullable<bool> _value_BeginConnected;
        private byte _state_BeginConnectionSite;
        private System.Nullable<int> _value_BeginConnectionSite;
        private byte _state_EndConnected;
        private System.Nullable<bool> _value_EndConnected;
        private byte _state_EndConnectionSite;
        private System.Nullable<int> _value_EndConnectionSite;
        private byte _state_BeginConnectedShape;
        private Microsoft.Office.Interop.PowerPoint.Shape _value_BeginConnectedShape;
        /// <summary>
        /// Records that building the wrapper has been attempted. This is separate from the raw read
        /// state, so a missing shape is not looked up again on each get.
        /// </summary>
        private bool _cacheBuilt_BeginConnectedShape;
        /// <summary>
        /// The wrapper for the begin shape, or null when the read failed or found no shape.
        /// </summary>
        private CachedShape _cache_BeginConnectedShape;
        private byte _state_EndConnectedShape;
        private Microsoft.Office.Interop.PowerPoint.Shape _value_EndConnectedShape;
        private bool _cacheBuilt_EndConnectedShape;
        private CachedShape _cache_EndConnectedShape;

        public CachedConnectorFormat(ConnectorFormat element)
        {
            _element = element;
        }

        public ConnectorFormat Element => _element;

        public bool TryGetType(out System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.ConnectorType> value)
        {
            // Only state 0 starts a read; after that the stored outcome is returned.
            if (_state_Type == 0)
            {
                try
                {
                    _value_Type = ConnectorFormatDefinition.Type(_element);
                    // An empty Nullable counts as a failure, so TryGetType returns true only when
                    // a ConnectorType is present.
                    _state_Type = !(_value_Type.HasValue) ? (byte)2 : (byte)1;
                }
                catch (COMException)
                {
                    // Exceptions of any kind give state 2, which is kept, so a failing slot is not
                    // retried.
                    _state_Type = 2;
                }
                catch (Exception)
                {
                    _state_Type = 2;
                }
            }
            value = _value_Type;
            return _state_Type == 1;
        }

        /// <summary>
        /// Null both when the type could not be read and when it was absent.
        /// </summary>
        public System.Nullable<BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums.ConnectorType> Type => TryGetType(out var value) ? value : default;
        public bool TryGetBeginConnected(out System.Nullable<bool> value)
        {
            if (_state_BeginConnected == 0)
            {
                try
                {
                    _value_BeginConnected = ConnectorFormatDefinition.BeginConnected(_element);
                    _state_BeginConnected = !(_value_BeginConnected.HasValue) ? (byte)2 : (byte)1;
                }
                catch (COMException)
                {
                    _state_BeginConnected = 2;
                }
                catch (Exception)
                {
                    _state_BeginConnected = 2;
                }
            }
            value = _value_BeginConnected;
            return _state_BeginConnected == 1;
        }

        public System.Nullable<bool> BeginConnected => TryGetBeginConnected(out var value) ? value : default;
        public bool TryGetBeginConnectionSite(out System.Nullable<int> value)
        {
            if (_state_BeginConnectionSite == 0)
            {
                try
                {
                    // Site numbers come back as int?. A read that throws leaves the field empty,
                    // so value is empty whenever false is returned.
                    _value_BeginConnectionSite = ConnectorFormatDefinition.BeginConnectionSite(_element);
                    _state_BeginConnectionSite = !(_value_BeginConnectionSite.HasValue) ? (byte)2 : (byte)1;
                }
                catch (COMException)
                {
                    _state_BeginConnectionSite = 2;
                }
                catch (Exception)
                {
                    _state_BeginConnectionSite = 2;
                }
            }
            value = _value_BeginConnectionSite;
            return _state_BeginConnectionSite == 1;
        }

        public System.Nullable<int> BeginConnectionSite => TryGetBeginConnectionSite(out var value) ? value : default;
        public bool TryGetEndConnected(out System.Nullable<bool> value)
        {
            if (_state_EndConnected == 0)
            {
                try
                {
                    _value_EndConnected = ConnectorFormatDefinition.EndConnected(_element);
                    _state_EndConnected = !(_value_EndConnected.HasValue) ? (byte)2 : (byte)1;
                }
                catch (COMException)
                {
                    _state_EndConnected = 2;
                }
                catch (Exception)
                {
                    _state_EndConnected = 2;
                }
            }
            value = _value_EndConnected;
            return _state_EndConnected == 1;
        }

        public System.Nullable<bool> EndConnected => TryGetEndConnected(out var value) ? value : default;
        public bool TryGetEndConnectionSite(out System.Nullable<int> value)
        {
            if (_state_EndConnectionSite == 0)
            {
                try
                {
                    _value_EndConnectionSite = ConnectorFormatDefinition.EndConnectionSite(_element);
                    _state_EndConnectionSite = !(_value_EndConnectionSite.HasValue) ? (byte)2 : (byte)1;
                }
                catch (COMException)
                {
                    _state_EndConnectionSite = 2;
                }
                catch (Exception)
                {
                    _state_EndConnectionSite = 2;
                }
            }
            value = _value_EndConnectionSite;
            return _state_EndConnectionSite == 1;
        }

        public System.Nullable<int> EndConnectionSite => TryGetEndConnectionSite(out var value) ? value : default;
        public bool TryGetBeginConnectedShape(out Microsoft.Office.Interop.PowerPoint.Shape value)
        {
            if (_state_BeginConnectedShape == 0)
            {
                try
                {
                    _value_BeginConnectedShape = ConnectorFormatDefinition.BeginConnectedShape(_element);
                    // For reference slots a null shape becomes state 2, just as an exception does.
                    _state_BeginConnectedShape = _value_BeginConnectedShape == null ? (byte)2 : (byte)1;
                }
                catch (COMException)
                {
                    _state_BeginConnectedShape = 2;
                }
                catch (Exception)
                {
                    _state_BeginConnectedShape = 2;
                }
            }
            value = _value_BeginConnectedShape;
            return _state_BeginConnectedShape == 1;
        }

        public ICachedShape BeginConnectedShape
        {
            get
            {
                // The flag is set before the read. Even when no shape is found, later gets return
                // the cached null at once.
                if (!_cacheBuilt_BeginConnectedShape)
                {
                    _cacheBuilt_BeginConnectedShape = true;
                    // This TryGet call also fills the raw shape slot, so a later
                    // TryGetBeginConnectedShape reuses its result.
                    if (TryGetBeginConnectedShape(out var nativeValue) && nativeValue != null)
                    {
                        // The wrapper is built only after a successful read, and every later get
                        // returns this same instance.
                        _cache_BeginConnectedShape = new CachedShape(nativeValue, null, null, null, null);
                    }
                }
                return _cache_BeginConnectedShape;
            }
        }

        public bool TryGetEndConnectedShape(out Microsoft.Office.Interop.PowerPoint.Shape value)
        {
            if (_state_EndConnectedShape == 0)
            {
                try
                {
                    // Mirrors the begin-shape read for the end of the connector.
                    _value_EndConnectedShape = ConnectorFormatDefinition.EndConnectedShape(_element);
                    _state_EndConnectedShape = _value_EndConnectedShape == null ? (byte)2 : (byte)1;
                }
                catch (COMException)
                {
                    _state_EndConnectedShape = 2;
                }
                catch (Exception)
                {
                    _state_EndConnectedShape = 2;
                }
            }
            value = _value_EndConnectedShape;
            return _state_EndConnectedShape == 1;
        }

        public ICachedShape EndConnectedShape
        {
            get
            {
                if (!_cacheBuilt_EndConnectedShape)
                {
                    // Same ordering as the begin shape: mark the wrapper as built, then try the
                    // read.
                    _cacheBuilt_EndConnectedShape = true;
                    if (TryGetEndConnectedShape(out var nativeValue) && nativeValue != null)
                    {
                        _cache_EndConnectedShape = new CachedShape(nativeValue, null, null, null, null);
                    }
                }
                // Null when the end shape could not be read or no shape was returned.
                return _cache_EndConnectedShape;
            }
        }
    }
}
