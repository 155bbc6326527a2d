/*
 * Moves an element's bounds a fixed fraction of the remaining gap toward its target on each call,
 * so repeated calls close in with shrinking steps.
 */
using System.Windows;

namespace BelreVo.Platform.Presentation.Animators
{
    public class FractionDistanceAnimator : IArrangeAnimator
    {
        internal double Fraction { get; set; }

        public FractionDistanceAnimator() : this(0.25)
        {
        }

        public FractionDistanceAnimator(double fraction)
        {
            this.Fraction = fraction;
        }

        #region IArrangeAnimator Members

        public Rect Arrange(double elapsedTime, Point desiredPosition, Size desiredSize, Point currentPosition, Size currentSize)
        {
            // With the default 0.25, current X 0 and desired X 100 give 25, then 43.75 on the next
            // call; elapsedTime is ignored, so progress depends on call count.
            double xFraction = ((desiredPosition.X - currentPosition.X) * this.Fraction);
            double yFraction = ((desiredPosition.Y - currentPosition.Y) * this.Fraction);

            double widthFraction = ((desiredSize.Width - currentSize.Width) * this.Fraction);
            double heightFraction = ((desiredSize.Height - currentSize.Height) * this.Fraction);

            return new Rect(
                    currentPosition.X + xFraction,
                    currentPosition.Y + yFraction,
                    currentSize.Width + widthFraction,
                    currentSize.Height + heightFraction);
        }

        #endregion
    }
}
