/*
 * Provides an x axis that leaves data untouched. Translation and friendly-name calls return the
 * same point or sequence they were given, added points are discarded, and recalculation reports
 * false. One shared instance with identifier 0 serves every NoOp request.
 */
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.General.Axis;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using JetBrains.Annotations;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model.Axis
{
    public sealed class NoopAxis : XAxisBase, IXAxis
    {
        /// <summary>
        /// Create returns this object every time, so every NoOp axis is the same instance and has
        /// identifier 0.
        /// </summary>
        public static NoopAxis Instance = new NoopAxis(0);

        private NoopAxis(ulong axisId) : base(axisId, XAxisType.NoOp)
        {
        }

        [NotNull]
        internal static NoopAxis Create()
        {
            return Instance;
        }

        public DataPoint TranslatePoint(DataPoint point)
        {
            Contract.Requires(point != null);

            return point;

        }

        public IEnumerable<DataPoint> TranslatePoints(IEnumerable<DataPoint> points)
        {
            Contract.Requires(points != null);

            return points;
        }

        public void AddPoints(IEnumerable<DataPoint> points)
        {
            Contract.Requires(points != null);
        }

        /// <summary>
        /// Always false, since the axis keeps no tenors or other state to rebuild.
        /// </summary>
        public bool Recalculate()
        {
            return false;
        }

        public IEnumerable<DataPoint> GetFriendlyNames(IEnumerable<DataPoint> points)
        {
            Contract.Requires(points != null);

            return points;
        }
    }
}
