using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.Platform.Presentation
{
    /// <summary>
    /// Panel in which only the contained child with highest best-fit value will be displayed.
    /// </summary>
    public class BestFitPanel : Panel
    {
        #region Attached properties

        /// <summary>Priority property</summary>
        public static readonly DependencyProperty PriorityProperty = DependencyProperty.RegisterAttached(
            "Priority", typeof(int?), typeof(BestFitPanel),
            new FrameworkPropertyMetadata(default(int?), FrameworkPropertyMetadataOptions.AffectsMeasure));

        /// <summary>Gets the priority for the specified object</summary>
        /// <param name="obj">Object to get the priority for</param>
        /// <returns>Priority for the specified object</returns>
        public static int? GetPriority(DependencyObject obj)
        {
            if (obj == null)
                throw new ArgumentNullException("obj");
            return (int?)obj.GetValue(PriorityProperty);
        }

        /// <summary>Sets the priority for the specified object</summary>
        /// <param name="obj">Object to set the priority for</param>
        /// <param name="priority">Value to set</param>
        public static void SetPriority(DependencyObject obj, int? priority)
        {
            if (obj == null)
                throw new ArgumentNullException("obj");
            obj.SetValue(PriorityProperty, priority);
        }

        #endregion Attached properties

        #region Dependency Properties

        private static readonly DependencyPropertyKey ActiveChildPropertyKey =
            DependencyProperty.RegisterReadOnly("ActiveChild", typeof(UIElement), typeof(BestFitPanel), null);

        /// <summary>ActiveChild property</summary>
        public static readonly DependencyProperty ActiveChildProperty = ActiveChildPropertyKey.DependencyProperty;

        /// <summary>Gets or sets the active child, which will be rendered</summary>
        public UIElement ActiveChild
        {
            get { return (UIElement)GetValue(ActiveChildProperty); }
            private set { SetValue(ActiveChildPropertyKey, value); }
        }

        #endregion Dependency properties

        /// <summary>
        /// Measures the size in layout required for child elements.
        /// </summary>
        protected override Size MeasureOverride(Size availableSize)
        {
            // A lower Priority sorts first. An unset Priority sorts as int.MaxValue + 1, computed
            // as a long so it cannot overflow, which places it after even int.MaxValue. OrderBy is
            // stable, so ties keep child order. The query is deferred and is sorted again on each
            // use below.
            var children = InternalChildren.Cast<UIElement>().OrderBy(uie => (long?)GetPriority(uie) ?? int.MaxValue + 1L);
            if (!children.Any())
            {
                return base.MeasureOverride(availableSize);
            }

            UIElement activeChild = null;
            // Children are measured unconstrained, in priority order, until the first one whose
            // natural size fits. Children after it are not measured. For example, with 200x50
            // available, a child of 250x30 is skipped and one of 150x30 is chosen.
            activeChild = children.FirstOrDefault(child =>
                {
                    child.Measure(new Size(double.PositiveInfinity, double.PositiveInfinity));

                    return child.DesiredSize.Width <= availableSize.Width
                        && child.DesiredSize.Height <= availableSize.Height;
                });


            // If nothing fits, the last child in priority order is shown, which is an unset or the
            // highest Priority value.
            if (activeChild == null)
                activeChild = children.Last();

            // The chosen child is measured again against the real available size, so its desired
            // size is the constrained one.
            activeChild.Measure(availableSize);
            ActiveChild = activeChild;

            return ActiveChild.DesiredSize;
        }

        /// <summary>
        /// Arranges the active child over the whole panel and collapses the others.
        /// </summary>
        protected override Size ArrangeOverride(Size finalSize)
        {
            if (ActiveChild == null)
            {
                return base.ArrangeOverride(finalSize);
            }

            foreach (UIElement child in InternalChildren)
            {
                if (child == ActiveChild)
                {
                    child.Arrange(new Rect(new Point(0, 0), finalSize));
                }
                else
                {
                    // Every other child gets a zero-size rect, so it takes up no space.
                    child.Arrange(new Rect(new Point(0, 0), new Size(0, 0)));
                }
            }

            return finalSize;
        }
    }
}
