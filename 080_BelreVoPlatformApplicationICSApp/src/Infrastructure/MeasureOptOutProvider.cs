/*
 * Decorator that can hide its child's width, height or both from the parent's layout by reporting
 * zero for them as its desired size. The child is still measured and arranged normally.
 */
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.Platform.Application.ICS.Application.Infrastructure
{
    public class MeasureOptOutProvider : Decorator
    {
        /// <summary>
        /// AffectsMeasure makes toggling this flag re-run measure, so the parent sees the changed
        /// desired size.
        /// </summary>
        public static readonly DependencyProperty OverrideWidthProperty =
           DependencyProperty.Register("OverrideWidth", typeof(bool), typeof(MeasureOptOutProvider),
           new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.AffectsMeasure));

        public bool OverrideWidth
        {
            get { return (bool)GetValue(OverrideWidthProperty); }
            set { SetValue(OverrideWidthProperty, value); }
        }

        public static readonly DependencyProperty OverrideHeightProperty =
            DependencyProperty.Register("OverrideHeight", typeof(bool), typeof(MeasureOptOutProvider),
            new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.AffectsMeasure));

        public bool OverrideHeight
        {
            get { return (bool)GetValue(OverrideHeightProperty); }
            set { SetValue(OverrideHeightProperty, value); }
        }

        protected override Size MeasureOverride(Size constraint)
        {
            // The child is measured first so it has a real desired size, and only the value passed
            // up is altered. For example, a 200 by 30 child with OverrideWidth set reports 0 by
            // 30.
            var measured = base.MeasureOverride(constraint);

            if (OverrideWidth)
            {
                measured.Width = 0;
            }

            if (OverrideHeight)
            {
                measured.Height = 0;
            }

            return measured;
        }

        protected override Size ArrangeOverride(Size arrangeSize)
        {
            // Measures again with the size actually granted, so the child is measured against that
            // size before it is arranged.
            Measure(arrangeSize);
            return base.ArrangeOverride(arrangeSize);
        }
    }

}
