using System;
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.Platform.Presentation
{
    /// <summary>
    /// A Panel that displays the content of a panel as an active panel, and each of its collapsed children.
    /// </summary>
    public class CollapsibleAccordionItemsPanel : Panel
    {
        /// <summary>Orientation property</summary>
        public static readonly DependencyProperty OrientationProperty =
            DependencyProperty.Register("Orientation", typeof(Orientation), typeof(CollapsibleAccordionItemsPanel),
            new FrameworkPropertyMetadata(Orientation.Vertical, FrameworkPropertyMetadataOptions.AffectsMeasure));

        /// <summary>Gets or sets the panel layout orientation.</summary>
        public Orientation Orientation
        {
            get { return (Orientation)GetValue(OrientationProperty); }
            set { SetValue(OrientationProperty, value); }
        }

        /// <summary>
        /// Provides the behavior for the Measure pass of the layout system. Classes can override this 
        /// method to define their own Measure pass behavior.
        /// </summary>
        protected override Size MeasureOverride(Size availableSize)
        {
            bool isHorizontal = Orientation == Orientation.Horizontal;

            // Each inactive child is offered an equal share along the layout axis. For example, a
            // width of 300 with 3 children gives 100 each. With no children the loop never runs
            // and an empty size is returned.
            Size minimumInactiveChildSize = new Size
                {
                    Width = isHorizontal ? availableSize.Width / Children.Count : availableSize.Width,
                    Height = !isHorizontal ? availableSize.Height / Children.Count : availableSize.Height,
                };

            // Loop through the Children collection once and call Measure.
            // Get the desired size and add it to a running total in the direction we're laying out.
            Size measuredSize = new Size();
            CollapsibleAccordionItem activeChild = null;
            foreach (UIElement child in Children)
            {
                CollapsibleAccordionItem item = child as CollapsibleAccordionItem;
                // Only the selected item of an expanded owner is active. It is measured last so it
                // can be offered what the others leave.
                if (item != null && item.Owner != null && item.Owner.IsExpanded && item.IsSelected)
                {
                    activeChild = item;
                    continue;
                }

                child.Measure(minimumInactiveChildSize);
                // Get the maximum possible size needed by the child and use it
                if (isHorizontal)
                {
                    // Present a width equal to the width taken up by the preceding children so far
                    measuredSize.Width += child.DesiredSize.Width;
                    measuredSize.Height = Math.Max(measuredSize.Height, child.DesiredSize.Height);
                }
                else
                {
                    // Present a height equal to the height taken up by the preceding children so far
                    measuredSize.Height += child.DesiredSize.Height;
                    measuredSize.Width = Math.Max(measuredSize.Width, child.DesiredSize.Width);
                }
            }

            if (activeChild != null)
            {
                // The active child gets the remainder along the axis. For example, a height of 500
                // with inactive heights totalling 90 offers 410. Infinite space stays infinite.
                Size maximumActiveChildSize = new Size
                {
                    Width = isHorizontal ? availableSize.Width - measuredSize.Width : availableSize.Width,
                    Height = !isHorizontal ? availableSize.Height - measuredSize.Height : availableSize.Height,
                };

                activeChild.Measure(maximumActiveChildSize);
                // Get the maximum possible size needed by the child and use it
                if (isHorizontal)
                {
                    // Present a width equal to the width taken up by the preceding children so far
                    measuredSize.Width += activeChild.DesiredSize.Width;
                    measuredSize.Height = Math.Max(measuredSize.Height, activeChild.DesiredSize.Height);
                }
                else
                {
                    // Present a height equal to the height taken up by the preceding children so far
                    measuredSize.Height += activeChild.DesiredSize.Height;
                    measuredSize.Width = Math.Max(measuredSize.Width, activeChild.DesiredSize.Width);
                }

            }

            return measuredSize;
        }

        /// <summary>
        /// Provides the behavior for the Arrange pass of a layout. Classes can override this method to define their 
        /// own Arrange pass behavior.
        /// </summary>
        protected override Size ArrangeOverride(Size finalSize)
        {
            bool isHorizontal = Orientation == Orientation.Horizontal;

            Size runningSize = new Size();

            double fixedSize = 0;
            foreach (UIElement child in Children)
            {
                // Sums the axis size of every unselected child; the selected one fills whatever is
                // left of finalSize.
                if (!(child is CollapsibleAccordionItem) || !((CollapsibleAccordionItem)child).IsSelected)
                {
                    fixedSize += isHorizontal ? child.DesiredSize.Width : child.DesiredSize.Height;
                }
            }



            foreach (UIElement child in Children)
            {
                CollapsibleAccordionItem item = child as CollapsibleAccordionItem;

                // Inactive children keep their desired size along the axis and stretch across the
                // full other axis.
                double childWidth = isHorizontal ? child.DesiredSize.Width : finalSize.Width;
                double childHeight = isHorizontal ? finalSize.Height : child.DesiredSize.Height;
                if (item != null && item.Owner != null && item.Owner.IsExpanded && item.IsSelected)
                {
                    if (isHorizontal)
                    {
                        // For example, a final width of 400 with 120 fixed gives the active child
                        // 280.
                        childWidth = finalSize.Width - fixedSize;
                    }
                    else
                    {
                        childHeight = finalSize.Height - fixedSize;
                    }
                }

                // Determine the Rectangle the child will be positioned in
                Rect childRect = new Rect(
                    new Point(isHorizontal ? runningSize.Width : 0, !isHorizontal ? runningSize.Height : 0),
                    new Size(childWidth, childHeight));

                // Set the position of the child
                child.Arrange(childRect);

                // Add something to the running size so that the next child will be alongside the previous
                if (isHorizontal)
                {
                    runningSize.Width += childWidth;
                    runningSize.Height = Math.Max(runningSize.Height, childHeight);
                }
                else
                {
                    runningSize.Width = Math.Max(runningSize.Width, childWidth);
                    runningSize.Height += childHeight;
                }
            }
            // The full final size is claimed whatever the children's total comes to.
            return finalSize;
        }
    }
}
