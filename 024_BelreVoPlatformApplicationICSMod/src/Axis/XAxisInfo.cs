/*
 * Holds an x axis's identifier and type as an immutable pair that Newtonsoft.Json can round-trip.
 * Serialization is opt-in, so only the two fields marked JsonProperty are written. On reading, the
 * private JsonConstructor creates an empty instance and Json.NET fills those readonly fields by
 * their property names.
 */
using System;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Axis;
using BelreVo.Platform.Application.ICS.General.Frequency;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Interop.WelleDorUnicode;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.Axis
{
    [Serializable]
    [JsonObject(MemberSerialization.OptIn)]
    public class XAxisInfo
    {
        [JsonProperty("AxisIdentifier")] private readonly ulong _axisIdentifier;
        public ulong AxisIdentifier { get { return _axisIdentifier; } }

        [JsonProperty("AxisType")] private readonly XAxisType _axisType;
        public XAxisType AxisType { get { return _axisType; } }
        
        [JsonConstructor]
        private XAxisInfo()
        { }

        /// <summary>
        /// Only code in the same assembly can create a populated instance, and neither value can
        /// change after construction.
        /// </summary>
        internal XAxisInfo(ulong axisId, XAxisType type)
        {
            _axisIdentifier = axisId;
            _axisType = type;
        }
    }
}
