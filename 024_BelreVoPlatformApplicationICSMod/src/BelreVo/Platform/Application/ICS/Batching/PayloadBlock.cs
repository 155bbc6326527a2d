using System.Windows;

namespace BelreVo.Platform.Application.ICS.Batching
{
    /// <summary>
    /// Encapsulates the attributes of a layout block that will
    /// consume a portion of a page (a body).
    /// </summary>
    public class PayloadBlock<T>
    {
        /// <summary>
        /// Retrieves or sets the bounds of the body.
        /// </summary>
        public Rect Bounds { get; set; }

        /// <summary>
        /// Retrieves or sets the payload inside the block.
        /// </summary>
        public T Payload { get; set; }
    }
}
