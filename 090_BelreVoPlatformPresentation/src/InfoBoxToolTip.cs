using System;
using System.Drawing;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Forms;

using Point = System.Windows.Point;
using Size = System.Windows.Size;
using ToolTip = System.Windows.Controls.ToolTip;

namespace BelreVo.Platform.Presentation
{
    /// <summary>
    /// The template should contain an InfoBoxDecorator with this name; without it the tip keeps
    /// plain ToolTip placement and no arrow offset is computed.
    /// </summary>
    [TemplatePart(Name = "PART_InfoBoxDecorator", Type = typeof(InfoBoxPopupDecorator))]
    public class InfoBoxToolTip : ToolTip
    {
        private readonly InfoBoxPlacementCalculator _placementCalculator = new InfoBoxPlacementCalculator();

        /// <summary>
        /// Placement and offsets as configured before opening, so OnClosed can undo the values
        /// computed for this showing.
        /// </summary>
        private double _oldHorizontalOffset;
        private double _oldVerticalOffset;
        private PlacementMode _oldPlacement;

        private InfoBoxPopupDecorator _decorator;

        public InfoBoxToolTip()
        {
        }

        #region Arrow Properties and DPs

        /// <summary>
        /// NaN until an opening with a decorator and a calculated origin sets a real offset.
        /// </summary>
        public static readonly DependencyProperty ArrowOffsetProperty =
            DependencyProperty.Register("ArrowOffset", typeof(Double), typeof(InfoBoxToolTip),
                new FrameworkPropertyMetadata(Double.NaN, FrameworkPropertyMetadataOptions.AffectsRender));

        public static readonly DependencyProperty ArrowHeightProperty =
            DependencyProperty.Register("ArrowHeight", typeof(double), typeof(InfoBoxToolTip),
                new FrameworkPropertyMetadata(0.0,
                    FrameworkPropertyMetadataOptions.AffectsRender | FrameworkPropertyMetadataOptions.AffectsMeasure));

        public static readonly DependencyProperty ArrowWidthProperty =
            DependencyProperty.Register("ArrowWidth", typeof(double), typeof(InfoBoxToolTip),
                new FrameworkPropertyMetadata(0.0,
                    FrameworkPropertyMetadataOptions.AffectsArrange | FrameworkPropertyMetadataOptions.AffectsRender |
                    FrameworkPropertyMetadataOptions.AffectsMeasure));

        public double ArrowOffset
        {
            get { return (double) GetValue(ArrowOffsetProperty); }
            set { SetValue(ArrowOffsetProperty, value); }
        }

        public double ArrowHeight
        {
            get { return (double) GetValue(ArrowHeightProperty); }
            set { SetValue(ArrowHeightProperty, value); }
        }

        public double ArrowWidth
        {
            get { return (double) GetValue(ArrowWidthProperty); }
            set { SetValue(ArrowWidthProperty, value); }
        }

        #endregion

        static InfoBoxToolTip()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(InfoBoxToolTip),
                new FrameworkPropertyMetadata(typeof(InfoBoxToolTip)));
        }

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            _decorator = Template.FindName("PART_InfoBoxDecorator", this) as InfoBoxPopupDecorator;
        }

        /// <summary>
        /// Positions the tip against the working area of the monitor holding the target's top-left
        /// corner, flipping placement if needed and offsetting so the arrow points at the target.
        /// </summary>
        protected override void OnOpened(RoutedEventArgs e)
        {
            base.OnOpened(e);

            // PlacementTarget is dereferenced here without a null check, so the tip must have a
            // target when it opens.
            Point placementTargetScreenLocation = PlacementTarget.PointToScreen(new Point(0, 0));

            // get the working area for the monitor that the left-upper corner of the info box target element is in
            Rectangle workingArea = Screen.FromPoint(new System.Drawing.Point(
                Convert.ToInt32(placementTargetScreenLocation.X),
                Convert.ToInt32(placementTargetScreenLocation.Y))).WorkingArea;
            Rect workingScreenArea = new Rect(new Point(workingArea.Left, workingArea.Top),
                new Size(workingArea.Width, workingArea.Height));

            // this is the area of the placement target
            Rect placementTargetArea = new Rect(placementTargetScreenLocation, PlacementTarget.RenderSize);

            // Saved before anything below changes them, so a later early return still leaves
            // OnClosed restoring the configured values.
            _oldPlacement = Placement;
            _oldHorizontalOffset = HorizontalOffset;
            _oldVerticalOffset = VerticalOffset;

            // if no decorator is found, screen offset affixing and arrow point 
            // properties will be uninitialized (NaN), and control will show as 
            // drop down from the control opening it - default tool tip behavior
            if (_decorator == null)
            {
                return;
            }

            // RenderSize is the size from the last layout pass, which can differ from the size
            // this showing will get.
            InfoBoxPlacementInfo placementInfo = _placementCalculator.Calculate(
                workingScreenArea, RenderSize,
                Effect, placementTargetArea, Placement, ArrowHeight, ArrowWidth);

            // Each element should have its arrow tip pointing to the center of the placement target.
            // Since we don't know the width or height of the arrow, we need to backout
            // the hidden and border area of the showing element to get the position
            // relative to the placement target instead of the control.
            PlacementMode placementMode = placementInfo.PlacementMode;
            // SetCurrentValue keeps any binding or style value on Placement intact, so OnClosed
            // can put back the old value.
            SetCurrentValue(PlacementProperty, placementMode);

            // Offsets and arrow offset change only when the calculator returns an origin;
            // otherwise only the placement changes.
            if (placementInfo.Origin is Point targetArrowOrigin && PlacementTarget != null)
            {
                // the placement target's left,top location
                Point targetLocation = PlacementTarget.PointToScreen(new Point(0, 0));

                // this infobox decorator's top,left location
                Point infoLocation = _decorator.PointToScreen(new Point(0, 0));

                // calculate the offset from the window's border to the upper-left of the target area
                double horizontalOffset = targetArrowOrigin.X - infoLocation.X;
                // Offsets are measured from the decorator's screen corner, which already includes
                // any template border or hidden area.
                double verticalOffset = targetArrowOrigin.Y - infoLocation.Y;

                // Only the offset across the placement direction is moved; the other one keeps its
                // configured value.
                if (placementMode == PlacementMode.Bottom || placementMode == PlacementMode.Top)
                {
                    // adjust for when the info box is above/below the placement target
                    horizontalOffset -= targetLocation.X - infoLocation.X;
                    SetCurrentValue(HorizontalOffsetProperty, horizontalOffset);
                }
                else
                {
                    // adjust for when the info box is to the left/right of the placement target
                    verticalOffset -= targetLocation.Y - infoLocation.Y;
                    SetCurrentValue(VerticalOffsetProperty, verticalOffset);
                }

                //if the original placement mode relative to the placement target was 'Top' and the new offsetted position flipped to 'Bottom', 
                //adjust the vertical offset
                if (placementMode == PlacementMode.Top && _oldPlacement == PlacementMode.Bottom)
                {
                    // Placement went from Bottom to Top, so the configured vertical offset no
                    // longer applies; this cancels the top margin instead.
                    SetCurrentValue(VerticalOffsetProperty, -Margin.Top);
                }

                //if the original placement mode relative to the placement target was 'Right' and the new offsetted position flipped to 'Left', 
                //adjust the horizontal offset
                else if (placementMode == PlacementMode.Left && _oldPlacement == PlacementMode.Right)
                {
                    // Placement went from Right to Left; same as above, using the left margin.
                    SetCurrentValue(HorizontalOffsetProperty, -Margin.Left);
                }

                SetCurrentValue(ArrowOffsetProperty, placementInfo.ArrowOffset);
            }
        }

        protected override void OnClosed(RoutedEventArgs e)
        {
            // Restored before base.OnClosed so the next opening starts from the configured
            // placement and offsets, not the flipped ones.
            SetCurrentValue(HorizontalOffsetProperty, _oldHorizontalOffset);
            SetCurrentValue(VerticalOffsetProperty, _oldVerticalOffset);

            SetCurrentValue(PlacementProperty, _oldPlacement);

            base.OnClosed(e);
        }
    }
}
