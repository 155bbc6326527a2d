/*
 * Holds the identifier and type that every axis implementation shares. Both are fixed at
 * construction. GetSerializationInfo packs them into an XAxisInfo, which AxisFactory.GetOrCreate
 * accepts to return or create the axis with that identifier and type.
 */
using BelreVo.Platform.Application.ICS.General.Axis;
using JetBrains.Annotations;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model.Axis
{
    public abstract class XAxisBase
    {
        private readonly ulong _axisIdentifier;
        private readonly XAxisType _axisType;

        public XAxisType AxisType
        {
            get { return _axisType; }
        }

        public ulong AxisIdentifier
        {
            get { return _axisIdentifier; }
        }

        /// <summary>
        /// Return serialization info for this axis.
        /// </summary>
        [NotNull]
        public XAxisInfo GetSerializationInfo()
        {
            return new XAxisInfo(AxisIdentifier, AxisType);
        }

        protected XAxisBase(ulong axisIdentifier, XAxisType axisType)
        {
            _axisIdentifier = axisIdentifier;
            _axisType = axisType;
        }
    }
}
