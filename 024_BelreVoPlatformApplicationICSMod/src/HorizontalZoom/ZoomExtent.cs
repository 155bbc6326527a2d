using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model.HorizontalZoom
{
    /// <summary>
    ///     Represents the result of the caculation of a ZoomExtent
    /// </summary>
    public abstract class ZoomExtent
    {
        /// <summary>
        /// One zoom bound. The position is never null, which is enforced by the constructor
        /// contract.
        /// </summary>
        private readonly DataPointComponent _position;
        private readonly bool _isStuck;

        public DataPointComponent Position
        {
            get { return _position; }
        }

        public bool IsStuck
        {
            get { return _isStuck; }
        }

        /// <summary>
        ///     Gets the corresponding value from the axis raw data
        /// </summary>
        /// <param name="axisValues">the axis raw data</param>
        /// <param name="axisTreatsDataAsIndexValues">whether the axis regards the data as index values</param>
        /// <returns>the corresponding value from the axis raw data</returns>
        public abstract object GetStickyValue(IEnumerable<object> axisValues, bool axisTreatsDataAsIndexValues);

        protected ZoomExtent(DataPointComponent value, bool isStuck)
        {
            Contract.Requires(null != value);
            _position = value;
            _isStuck = isStuck;
        }
    }
}
