using System;
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.General.Axis;
using JetBrains.Annotations;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model.Axis
{
    public class AxisFactory
    {
        [NotNull]
        public IXAxis GetOrCreate([NotNull] XAxisInfo axisInfo)
        {
            Contract.Requires(axisInfo != null, "null != axisInfo");
            var axis = GetOrCreate(axisInfo.AxisType, axisInfo.AxisIdentifier);

            return axis;
        }

        /// <summary>
        /// A new axis of the type under the next unused identifier; the NoOp axis is the shared
        /// one with identifier 0, so new axes of other types are numbered from 1.
        /// </summary>
        [NotNull]
        public IXAxis GetOrCreate(XAxisType type)
        {
            return type == XAxisType.NoOp
                ? GetOrCreate(type, 0)
                : GetOrCreate(type, Math.Max(_nextAxisId, 1));
        }

        /// <summary>
        /// Axes are cached per identifier. A second request with the same id returns the same
        /// instance, but must ask for the same type or it throws.
        /// </summary>
        [NotNull]
        public IXAxis GetOrCreate(XAxisType type, ulong axisId)
        {
            IXAxis axis = null;
            if (_axes.TryGetValue(axisId, out axis))
            {
                if (axis.AxisType != type)
                {
                    throw new InvalidOperationException("An axis with the specified Id was already created but is of an unmatching type");
                }

                return axis;
            }

            axis = Create(type, axisId);
            // The cache key is the requested identifier; for Default the axis's own identifier is
            // always 0 because NoopAxis is a shared singleton, whatever axisId was passed.
            _axes.Add(axisId, axis);

            // Tracks one past the highest id seen; checked makes ulong.MaxValue throw
            // OverflowException instead of wrapping to zero.
            if (axisId >= _nextAxisId)
            {
                _nextAxisId = checked(axisId + 1);
            }
            return axis;
        }

        [NotNull]
        private IXAxis Create(XAxisType type, ulong axisId)
        {
            switch (type)
            {
                case XAxisType.NoOp:
                    return NoopAxis.Create();

                case XAxisType.Tenor:
                    return TenorAxis.Create(axisId);
                default:
                    throw new ArgumentOutOfRangeException(nameof(type));
            }
        }

        private ulong _nextAxisId;
        private readonly IDictionary<ulong, IXAxis> _axes = new Dictionary<ulong, IXAxis>();
    }
}
