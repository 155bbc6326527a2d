using System;
using System.Collections.Generic;
using System.Windows;

namespace BelreVo.Platform.Presentation
{
    /// <summary>
    /// Moves the children of an animated panel a step towards their arranged place. Each child
    /// carries where it is now (CurrentPosition, CurrentSize) and, when OverrideArrange is set,
    /// where it should go (OverridePosition, OverrideSize) instead of where the panel placed it.
    /// </summary>
    public static class AnimationBase
    {
        private const double Tolerance = 0.5;

        public static readonly DependencyProperty OverrideArrangeProperty =
            DependencyProperty.RegisterAttached("OverrideArrange", typeof(bool), typeof(AnimationBase), new PropertyMetadata(false));

        public static readonly DependencyProperty OverridePositionProperty =
            DependencyProperty.RegisterAttached("OverridePosition", typeof(Point), typeof(AnimationBase), new PropertyMetadata(new Point()));

        public static readonly DependencyProperty OverrideSizeProperty =
            DependencyProperty.RegisterAttached("OverrideSize", typeof(Size), typeof(AnimationBase), new PropertyMetadata(new Size()));

        public static readonly DependencyProperty CurrentPositionProperty =
            DependencyProperty.RegisterAttached("CurrentPosition", typeof(Point), typeof(AnimationBase), new PropertyMetadata(new Point()));

        public static readonly DependencyProperty CurrentSizeProperty =
            DependencyProperty.RegisterAttached("CurrentSize", typeof(Size), typeof(AnimationBase), new PropertyMetadata(new Size()));

        /// <summary>
        /// Within half a device-independent pixel, which the eye cannot tell apart.
        /// </summary>
        public static bool IsNearlyEqual(double first, double second)
        {
            return Math.Abs(first - second) < Tolerance;
        }

        /// <summary>
        /// Arranges each child at the animator's next step from its current place towards its
        /// target, and records that step as its current place.
        /// </summary>
        public static void Arrange(double elapsedTime, UIElement panel, IEnumerable<FrameworkElement> children, IArrangeAnimator animator)
        {
            foreach (var child in children)
            {
                if (child == null)
                    continue;

                var overridden = (bool)child.GetValue(OverrideArrangeProperty);
                var desiredPosition = overridden ? (Point)child.GetValue(OverridePositionProperty) : child.TranslatePoint(new Point(), panel);
                var desiredSize = overridden ? (Size)child.GetValue(OverrideSizeProperty) : child.RenderSize;

                var next = animator.Arrange(elapsedTime, desiredPosition, desiredSize,
                    (Point)child.GetValue(CurrentPositionProperty), (Size)child.GetValue(CurrentSizeProperty));

                child.Arrange(next);
                child.SetValue(CurrentPositionProperty, next.Location);
                child.SetValue(CurrentSizeProperty, next.Size);
            }
        }
    }
}
