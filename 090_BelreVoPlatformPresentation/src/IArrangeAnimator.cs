using System.Windows;

namespace BelreVo.Platform.Presentation
{
    /// <summary>
    /// Computes the next arranged bounds of an element moving towards its desired position and size.
    /// </summary>
    public interface IArrangeAnimator
    {
        /// <summary>
        /// Called repeatedly; each result becomes the next current position and size.
        /// </summary>
        Rect Arrange(double elapsedTime, Point desiredPosition, Size desiredSize, Point currentPosition, Size currentSize);
    }
}
