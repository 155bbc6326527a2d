/*
 * Stacks the children vertically at the panel's full width and shares the height between them. In
 * the measure pass, each child gets a ControlSizing that measures it at its natural height.
 * Children with CanAutoSize false get their natural height first, and the auto-sizing children
 * share what is left. In the arrange pass, children are laid out at their measured heights, and
 * any spare height goes to one expanded Expander chosen by ExtraSpacePriority.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.TaskPane.Lib.Controls
{
    public class SizingPanel : Panel
    {

        /// <summary>
        /// Holds one child's layout state for a single measure pass. Creating it measures the child
        /// at the given width with unbounded height, so DesiredHeight starts as the natural height.
        /// </summary>
        public class ControlSizing
        {
            public readonly UIElement Control;
            private readonly Size _constraint;
            private double _allocatedHeight;

            public ControlSizing(UIElement control, double width)
            {
                Control = control;
                _constraint = new Size(width, double.PositiveInfinity);
                Control.Measure(_constraint);
            }

            public bool CanAutoSize { get { return SizingPanel.GetCanAutoSize(Control); } }

            public bool WillTakeUpSpace { get { return Control.Visibility != Visibility.Collapsed; } }

            public double DesiredHeight { get { return Control.DesiredSize.Height; } }

            public void AllocateToDesiredHeight()
            {
                AllocatedHeight = DesiredHeight;
            }

            /// <summary>
            /// Setting the value re-measures the child. If the value equals the current desired
            /// height, the height is left unbounded; otherwise the value is the height limit, which
            /// caps the DesiredSize that ArrangeOverride later reads. An infinite allocation reads
            /// back as the desired height.
            /// </summary>
            public double AllocatedHeight
            {
                get
                {
                    return _allocatedHeight == double.PositiveInfinity ? Control.DesiredSize.Height : _allocatedHeight;
                }
                set
                {
                    _allocatedHeight = value;

                    Control.Measure(new Size
                    {
                        Height = (_allocatedHeight == Control.DesiredSize.Height ? double.PositiveInfinity : _allocatedHeight),
                        Width = _constraint.Width
                    });
                }
            }
        }

        /// <summary>
        /// Defaults to true. A child set to false gets exactly its natural height before the others
        /// share the rest, and it can never take spare height in arrange.
        /// </summary>
        public static readonly DependencyProperty CanAutoSizeProperty = DependencyProperty.RegisterAttached(
            "CanAutoSize",
            typeof(bool),
            typeof(SizingPanel),
            new FrameworkPropertyMetadata(true, FrameworkPropertyMetadataOptions.AffectsMeasure));

        /// <summary>
        /// Lower values win when ArrangeOverride picks the child to stretch. With the default of
        /// int.MaxValue, any child given a smaller value is preferred.
        /// </summary>
        public static readonly DependencyProperty ExtraSpacePriorityProperty = DependencyProperty.RegisterAttached(
            "ExtraSpacePriority",
            typeof(int),
            typeof(SizingPanel),
            new FrameworkPropertyMetadata(int.MaxValue, FrameworkPropertyMetadataOptions.AffectsMeasure));

        public static void SetCanAutoSize(UIElement element, bool value)
        {
            element.SetValue(CanAutoSizeProperty, value);
        }

        [AttachedPropertyBrowsableForChildren]
        public static bool GetCanAutoSize(UIElement element)
        {
            return (bool)element.GetValue(CanAutoSizeProperty);
        }

        public static void SetExtraSpacePriority(UIElement element, int value)
        {
            element.SetValue(ExtraSpacePriorityProperty, value);
        }

        [AttachedPropertyBrowsableForChildren]
        public static int GetExtraSpacePriority(UIElement element)
        {
            return (int)element.GetValue(ExtraSpacePriorityProperty);
        }

        /// <summary>
        /// Only the first layout error in the panel's lifetime is logged. Later errors, and any
        /// failure of the logger itself, are ignored, so neither layout override throws.
        /// </summary>
        private bool _haveLoggedLayoutError;

        private void LogLayoutError(string whichPass, Exception ex)
        {
            try
            {
                if (!_haveLoggedLayoutError)
                {
                    _haveLoggedLayoutError = true;
                    TPLogger.Error(string.Format("Layout error during {0}", whichPass), ex);
                }
            }
            catch
            {
            }
        }

        protected override Size MeasureOverride(Size constraint)
        {
            try
            {
                var sizings = GetChildSizers(constraint);

                DetermineChildHeights(sizings, constraint.Height);

                // The requested height is the sum of the allocations. It can exceed the constraint
                // when the fixed children alone overflow it.
                var totalHeight = sizings.Sum(sizer => sizer.AllocatedHeight);

                // An unbounded width resolves to the widest child; otherwise the panel takes the
                // full given width.
                double desiredWidth = (constraint.Width == double.PositiveInfinity)
                    ? Children.Cast<FrameworkElement>().Max(child => child.DesiredSize.Width)
                    : constraint.Width;

                return new Size(desiredWidth, totalHeight);
            }
            catch (Exception ex)
            {
                LogLayoutError("measure", ex);

                return new Size(0, 0);
            }
        }

        private List<ControlSizing> GetChildSizers(Size constraint)
        {
            var sizers = new List<ControlSizing>(Children.Count);

            foreach (UIElement element in Children)
            {
                sizers.Add(new ControlSizing(element, constraint.Width));
            }

            return sizers;
        }

        private void DetermineChildHeights(IEnumerable<ControlSizing> controls, double availableSpace)
        {
            double unallocatedHeight = AllocateFixedHeights(controls.Where(c => !c.CanAutoSize).ToList(), availableSpace);

            var adjustableControls = controls.Where(c => c.CanAutoSize).ToList();

            AllocateAdjustableHeights(adjustableControls, unallocatedHeight);
        }

        private static double AllocateFixedHeights(List<ControlSizing> fixedControls, double availableSpace)
        {
            foreach (ControlSizing control in fixedControls)
            {
                control.AllocateToDesiredHeight();

                availableSpace -= control.AllocatedHeight;
            }

            // Floored at zero, so overflowing fixed children leave the auto-sizing ones no budget
            // rather than a negative one.
            return (0 < availableSpace ? availableSpace : 0);
        }

        /// <summary>
        /// Divides the budget evenly between the visible children. Each child whose natural height
        /// fits keeps it, and the rest are handled by a recursive call with the height that is
        /// left. For example, with 300 among children wanting 50, 200 and 80, the share is 100. The
        /// 50 and 80 children keep their heights, leaving 170, and the recursive call gives the 200
        /// child those 170.
        /// </summary>
        public virtual void AllocateAdjustableHeights(List<ControlSizing> sizableControls, double availableSpace)
        {
            // Collapsed children are not counted in the divisor, but they still go through the
            // loop, where their zero natural height always fits.
            int visibleControlCount = sizableControls.Where(ctrl => ctrl.WillTakeUpSpace).Count();

            if (visibleControlCount == 0)
            {
                return;
            }

            double controlSpace = availableSpace / visibleControlCount;

            var controlsWithSpaceAllocated = new List<ControlSizing>(sizableControls.Count);

            foreach (ControlSizing control in sizableControls)
            {
                if (control.DesiredHeight <= controlSpace && control.DesiredHeight <= availableSpace)
                {
                    control.AllocateToDesiredHeight();
                    availableSpace -= control.AllocatedHeight;
                }
                else
                {
                    controlsWithSpaceAllocated.Add(control);
                }
            }

            if (controlsWithSpaceAllocated.Count == 0)
            {
                return;
            }

            // If no child fits, recursing would only repeat the same call, so every child is
            // capped at the equal share instead. For example, 90 between children wanting 100 and
            // 200 gives 45 each.
            if (controlsWithSpaceAllocated.Count == sizableControls.Count)
            {
                foreach (ControlSizing sizing in sizableControls)
                {
                    sizing.AllocatedHeight = controlSpace;
                }
                return;
            }

            // Each recursive call has fewer children than the one before, because at least one
            // child kept its natural height.
            AllocateAdjustableHeights(controlsWithSpaceAllocated, availableSpace);
        }

        /// <summary>
        /// Stacks the children top to bottom at their measured heights, each capped on its own at
        /// the panel height. Any height left over goes to the child that ChildToStretch picks. If
        /// it picks none, that height stays empty below the stack.
        /// </summary>
        protected override Size ArrangeOverride(Size arrangeSize)
        {
            try
            {
                double accumulatedTop = 0;

                double calculatedHeight = arrangeSize.Height;

                double measuredHeight = 0;

                var heights = new double[Children.Count];

                for (int x = 0; x < Children.Count; x++)
                {
                    heights[x] = Math.Min(Children[x].DesiredSize.Height, calculatedHeight);

                    measuredHeight += heights[x];
                }

                double dif = calculatedHeight - measuredHeight;

                if (dif > 0)
                {
                    int fillIndex = ChildToStretch();

                    if (fillIndex >= 0)
                    {
                        heights[fillIndex] += dif;
                    }
                }

                for (int x = 0; x < Children.Count; x++)
                {
                    UIElement child = Children[x];
                    // The running top adds the rounded heights, so the children abut with no gaps
                    // left by rounding.
                    double height = Math.Round(heights[x], 2);

                    var drawArea = new Rect(0, accumulatedTop, arrangeSize.Width, height);

                    child.Arrange(drawArea);

                    accumulatedTop += height;
                }
            }
            catch (Exception ex)
            {
                LogLayoutError("arrange", ex);
            }

            return arrangeSize;
        }

        /// <summary>
        /// Orders the children by ExtraSpacePriority ascending, breaking ties in favour of the
        /// higher index, and returns the first one CanFillExtraSpace accepts, or -1. When every
        /// priority is at its default, this is the lowest qualifying child in the stack.
        /// </summary>
        protected virtual int ChildToStretch()
        {
            if (Children == null || Children.Count == 0)
            {
                return -1;
            }

            var sortedChildren = new List<KeyValuePair<int, int>>();

            for (int x = 0; x < Children.Count; x++)
            {
                sortedChildren.Add(new KeyValuePair<int, int>(x, SizingPanel.GetExtraSpacePriority(Children[x])));
            }

            var sortedList = sortedChildren.OrderBy(o => o.Value).ThenByDescending(o=> o.Key).Select(o => o.Key).ToList();

            foreach (var id in sortedList)
            {
                if (CanFillExtraSpace(Children[id]))
                {
                    return id;
                }
            }

            return -1;
        }

        /// <summary>
        /// Only an Expander that is expanded, Visible (not Hidden or Collapsed) and auto-sizing may
        /// take the spare height.
        /// </summary>
        protected virtual bool CanFillExtraSpace(UIElement element)
        {
            if (element == null)
            {
                return false;
            }

            var expander = element as Expander;
            
            return expander != null && expander.IsExpanded && expander.Visibility == Visibility.Visible && GetCanAutoSize(expander);
        }
    }
}
