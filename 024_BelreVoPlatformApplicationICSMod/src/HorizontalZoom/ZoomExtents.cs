using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Model.Drawings;

namespace BelreVo.Platform.Application.ICS.Model.HorizontalZoom
{
    /// <summary>
    ///     Represents the two horizontal extents of a horizonal zoom drawing tool
    /// </summary>
    /// <remarks>
    ///     This could be expanded to include the vertical extents (of a vertical zoom drawing tool) if need be.
    ///     Most likely useful in MultiScale situations.
    /// </remarks>
    public sealed class ZoomExtents
    {
        private readonly BeginZoomExtent _beginZoomExtent;
        private readonly EndZoomExtent _endZoomExtent;

        /// <summary>
        ///     Gets the Begin-side zoom extent
        /// </summary>
        public ZoomExtent ZoomExtentBegin
        {
            get { return _beginZoomExtent; }
        }

        /// <summary>
        ///     Gets the End-side zoom extent
        /// </summary>
        public ZoomExtent ZoomExtentEnd
        {
            get { return _endZoomExtent; }
        }

        /// <summary>
        /// Takes the first two entries of the extents, in begin-then-end order. Any entries after
        /// the second are ignored.
        /// </summary>
        public ZoomExtents(DataPointComponent[] denormalizedExtents, DataPointComponent firstAxisValue, DataPointComponent lastAxisValue)
        {

            Contract.Requires(null != denormalizedExtents);
            Contract.Requires((denormalizedExtents.Length >= 2));
            Contract.Requires(null != firstAxisValue);
            Contract.Requires(null != lastAxisValue);
            _beginZoomExtent = BeginZoomExtent.Create(denormalizedExtents[0], firstAxisValue);
            _endZoomExtent = EndZoomExtent.Create(denormalizedExtents[1], lastAxisValue);
        }

        /// <summary>
        /// Used where the begin and end extents are already built.
        /// </summary>
        internal ZoomExtents(BeginZoomExtent beginZoomExtent, EndZoomExtent endZoomExtent)
        {
            Contract.Requires(null != beginZoomExtent);
            Contract.Requires(null != endZoomExtent);
            _beginZoomExtent = beginZoomExtent;
            _endZoomExtent = endZoomExtent;
        }
    }

}
