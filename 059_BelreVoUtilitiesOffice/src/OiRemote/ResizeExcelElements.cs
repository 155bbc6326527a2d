using System;
using System.Collections.Generic;

namespace BelreVo.Utilities.Office.OiRemote
{
    /// <summary>
    /// The result of resizing excel elements.
    /// </summary>
    public class ResizeExcelElementsResult
    {
        /// <summary>
        /// The successes of resizing elements.
        /// The order of the list matches the order of the resize input list.
        /// For example, a <see cref="ResizeElementInput"/> instance at index 2 of the input list will give its success value at index 2 of this list.
        /// </summary>
        public IList<bool> Success { get; set; }
    }

    /// <summary>
    /// A composite input containing the axis, resize mode, and whether absolute, and references
    /// of a given range/reference to resize.
    /// </summary>
    public class ResizeElementInput
    {
        // rows can be no taller than 409 points (26.96 cms; 10.61 inches)
        public const double MaxRowHeight = 409;
        // columns can be no wider than 255 characters
        public const double MaxColumnWidth = 255;

        /// <summary>
        /// Whether to resize along the row or column axis.
        /// </summary>
        public AxisType ResizeAxis { get; set; }

        /// <summary>
        /// Whether to resize to an absolute size (specified in <see cref="AbsoluteSize"/>), 
        /// fit to content, or auto fit.
        /// </summary>
        public Mode ResizeMode { get; set; }

        /// <summary>
        /// The target range or reference to resize.
        /// </summary>
        public RangeReferenceAddress ResizeTarget { get; set; }

        /// <summary>
        /// The raw value is stored unclamped; clamping happens on read, so changing ResizeAxis
        /// later changes the limit applied.
        /// </summary>
        private double _absoluteSize;
        /// <summary>
        /// The value is clamped between 0 and the maximum length (409 points for rows; 255 characters for columns).
        /// If the axis being resized is the row axis, the height is absolute with respect to points. (
        /// If the axis being resized is the column, the width is absolute with respect to the number of characters
        /// in the cell - so anything above 255 is illegal.
        /// </summary>
        public double AbsoluteSize
        {
            get
            {
                // Clamping example: 500 on ROW reads as 409, 300 on COL reads as 255, and -5 on
                // either axis reads as 0.
                switch (ResizeAxis)
                {
                    case AxisType.ROW:
                        return Math.Max(0, Math.Min(_absoluteSize, ResizeElementInput.MaxRowHeight));
                    case AxisType.COL:
                    // Any unrecognized axis value is clamped to the column limit.
                    default:
                        return Math.Max(0, Math.Min(_absoluteSize, ResizeElementInput.MaxColumnWidth));
                }
            }
            set
            {
                _absoluteSize = value;
            }
        }

        /// <summary>
        /// Creates an instance of <see cref="ResizeElementInput"/>.
        /// </summary>
        /// <param name="resizeAxis">Whether to resize the rows or columns of the target.</param>
        /// <param name="resizeMode">Whether to resize absolutely, fit to content, or auto fit.</param>
        /// <param name="resizeTarget">The target range or reference to resize.</param>
        /// <param name="absoluteSize">
        /// If resizing absolutely, the target height or width for the row(s) or column(s).
        /// The value is clamped between 0 and the maximum length (409 points for rows; 255 characters for columns).
        /// </param>
        public ResizeElementInput(
            ResizeElementInput.AxisType resizeAxis,
            ResizeElementInput.Mode resizeMode,
            RangeReferenceAddress resizeTarget,
            double absoluteSize = 0d)
        {
            ResizeAxis = resizeAxis;
            ResizeMode = resizeMode;
            ResizeTarget = resizeTarget;
            // Applies even when the mode is not ABSOLUTE, where the value defaults to 0.
            AbsoluteSize = absoluteSize;
        }

        /// <summary>
        /// Resize axes for rows or columns.
        /// </summary>
        public enum AxisType
        {
            ROW,
            COL
        }

        /// <summary>
        /// Resize modes for absolute, fitting to content, or auto fit.
        /// </summary>
        public enum Mode
        {
            ABSOLUTE,
            FIT,
            AUTO
        }
    }
}
