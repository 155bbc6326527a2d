/*
 * Draws a speech-bubble box around a single child that sits inside a Popup: a bordered rectangle
 * with a triangular arrow on one side, kept pointing at the popup's placement target. Measure and
 * arrange reserve ArrowHeight on the arrow's axis. GetPoints turns the border, padding, child
 * margin and child render size into corner and arrow vertices. OnRender strokes these as one
 * closed path when the border is uniform, or side by side with separate pens when it is not.
 * OnInitialized finds the enclosing Popup, saves its placement, offsets and the arrow direction,
 * and hooks Opened and Closed. Opened nudges the offset so the arrow tip lands on the target and
 * switches placement and arrow side if the tip falls outside it; Closed restores the saved values.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Automation.Peers;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Data;
using System.Windows.Media;
using System.Windows.Media.Effects;

namespace BelreVo.Platform.Presentation
{
    /// <summary>
    /// Expects FindPopup, starting at its child, to reach a Popup, and that popup must have a
    /// PlacementTarget by the time it opens.
    /// </summary>
    public class InfoBoxPopupDecorator : Decorator
    {
        /// <summary>
        /// Values saved in OnInitialized and written back by decoratedPopup_Closed, so the offset
        /// and placement changes made in decoratedPopup_Opened do not pile up from one opening to
        /// the next.
        /// </summary>
        private PlacementMode oldPopupPlacement;
        private ArrowDirectionMode oldArrowDirection;
        private double oldHorizontalOffset;
        private double oldVerticalOffset;

        static InfoBoxPopupDecorator()
        {
            // Changing ChildMargin only forces a redraw, because it feeds GetPoints and not
            // layout; measure needs no update since the child's DesiredSize already includes its
            // margin.
            ChildMarginProperty = DependencyProperty.Register(nameof(ChildMargin), typeof(Thickness), typeof(InfoBoxPopupDecorator),
                new FrameworkPropertyMetadata(new Thickness(0), FrameworkPropertyMetadataOptions.AffectsRender));

            // Switching the arrow side moves the child and changes which axis grows by
            // ArrowHeight, so measure, arrange and render all rerun. The default side is Left.
            ArrowDirectionProperty = DependencyProperty.Register(nameof(ArrowDirection), typeof(ArrowDirectionMode), typeof(InfoBoxPopupDecorator),
                new FrameworkPropertyMetadata(ArrowDirectionMode.Left, FrameworkPropertyMetadataOptions.AffectsMeasure |
                FrameworkPropertyMetadataOptions.AffectsArrange | FrameworkPropertyMetadataOptions.AffectsRender));

            BorderThicknessProperty = DependencyProperty.Register(nameof(BorderThickness), typeof(Thickness), typeof(InfoBoxPopupDecorator),
                new FrameworkPropertyMetadata(new Thickness(1), FrameworkPropertyMetadataOptions.AffectsMeasure
                | FrameworkPropertyMetadataOptions.AffectsArrange | FrameworkPropertyMetadataOptions.AffectsRender));

            BorderBrushProperty = DependencyProperty.Register(nameof(BorderBrush), typeof(Brush), typeof(InfoBoxPopupDecorator),
                new FrameworkPropertyMetadata(Brushes.Black, FrameworkPropertyMetadataOptions.AffectsRender));

            BackgroundProperty = DependencyProperty.Register(nameof(Background), typeof(Brush), typeof(InfoBoxPopupDecorator),
                new FrameworkPropertyMetadata(Brushes.White, FrameworkPropertyMetadataOptions.AffectsRender));

            PaddingProperty = DependencyProperty.Register(nameof(Padding), typeof(Thickness), typeof(InfoBoxPopupDecorator),
                new FrameworkPropertyMetadata(new Thickness(1), FrameworkPropertyMetadataOptions.AffectsMeasure
                | FrameworkPropertyMetadataOptions.AffectsArrange | FrameworkPropertyMetadataOptions.AffectsRender));

            // BindToMargin carries no layout flags of its own; the layout update comes through the
            // Margin property it is bound to in OnInitialized.
            BindToMarginProperty = DependencyProperty.Register(nameof(BindToMargin), typeof(Thickness), typeof(InfoBoxPopupDecorator),
                new PropertyMetadata(new Thickness(0)));

            // Lets a style keyed on this type apply to it instead of the one keyed on Decorator.
            FrameworkElement.DefaultStyleKeyProperty.OverrideMetadata(typeof(InfoBoxPopupDecorator), new FrameworkPropertyMetadata(typeof(InfoBoxPopupDecorator)));
            // Hooks Effect changes for this type so that a newly set drop shadow resizes the
            // margins at once, not only on the next open or close.
            UIElement.EffectProperty.OverrideMetadata(typeof(InfoBoxPopupDecorator), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.AffectsRender, OnEffectChanged));
        }

        public InfoBoxPopupDecorator() : base()
        {
            // Arrow geometry in device-independent pixels: the arrow sticks out 16 from the box
            // and has a 32-wide base that starts 20 from the box corner. The tip therefore sits 20
            // + 32 / 2 = 36 from that corner, before the half-border inset.
            ArrowHeight = 16;
            ArrowWidth = 32;
            ArrowDistanceFromDecoratorVertex = 20;
            oldVerticalOffset = 0;
            oldHorizontalOffset = 0;
        }

        private static void OnEffectChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            // Only a DropShadowEffect changes the margins; setting another effect or clearing it
            // leaves the last computed margin in place.
            DropShadowEffect newEffect = e.NewValue as DropShadowEffect;
            InfoBoxPopupDecorator decorator = d as InfoBoxPopupDecorator;

            if (newEffect != null)
            {
                decorator.AdjustMargins();
            }
        }

        /// <summary>
        /// Plain CLR properties, not dependency properties, so changing them does not by itself
        /// trigger layout or a redraw.
        /// </summary>
        private double ArrowHeight { get; set; }

        private double ArrowWidth { get; set; }

        private double ArrowDistanceFromDecoratorVertex { get; set; }

        /// <summary>
        /// Mirrors the child's Margin through the binding made in OnInitialized. GetPoints adds it
        /// back because the child's RenderSize excludes its margin.
        /// </summary>
        private Thickness ChildMargin
        {
            get { return (Thickness)GetValue(ChildMarginProperty); }
            set { SetValue(ChildMarginProperty, value); }
        }

        public ArrowDirectionMode ArrowDirection
        {
            get { return (ArrowDirectionMode)GetValue(ArrowDirectionProperty); }
            set { SetValue(ArrowDirectionProperty, value); }
        }

        public Thickness BorderThickness
        {
            get { return (Thickness)GetValue(BorderThicknessProperty); }
            set { SetValue(BorderThicknessProperty, value); }
        }

        public Brush BorderBrush
        {
            get { return (Brush)GetValue(BorderBrushProperty); }
            set { SetValue(BorderBrushProperty, value); }
        }

        public Brush Background
        {
            get { return (Brush)GetValue(BackgroundProperty); }
            set { SetValue(BackgroundProperty, value); }
        }

        public Thickness Padding
        {
            get { return (Thickness)GetValue(PaddingProperty); }
            set { SetValue(PaddingProperty, value); }
        }

        /// <summary>
        /// AdjustMargins writes here, and the self-binding set up in OnInitialized carries each
        /// value into the decorator's own Margin.
        /// </summary>
        private Thickness BindToMargin
        {
            get { return (Thickness)GetValue(BindToMarginProperty); }
            set { SetValue(BindToMarginProperty, value); }
        }

        protected override void OnInitialized(EventArgs e)
        {
            base.OnInitialized(e);

            // From here on Margin follows BindToMargin. A local value later set on Margin would
            // replace this binding.
            Binding bindToMarginBinding = new Binding();
            bindToMarginBinding.Source = this;
            bindToMarginBinding.Path = new PropertyPath("BindToMargin");
            this.SetBinding(MarginProperty, bindToMarginBinding);

            // The child margin binding is made only if the child is a FrameworkElement at
            // initialization; otherwise ChildMargin keeps its zero default.
            FrameworkElement childElement = Child as FrameworkElement;
            if (childElement != null)
            {
                Binding childMarginBinding = new Binding();
                childMarginBinding.Source = childElement;
                childMarginBinding.Path = new PropertyPath("Margin");
                this.SetBinding(ChildMarginProperty, childMarginBinding);
            }

            // The search climbs from the child through this decorator to the enclosing popup. The
            // popup has to exist, because its properties are read on the very next lines.
            Popup popup = FindPopup(this.Child);

            oldHorizontalOffset = popup.HorizontalOffset;
            oldVerticalOffset = popup.VerticalOffset;
            oldArrowDirection = ArrowDirection;
            oldPopupPlacement = popup.Placement;

            // With transparency, the area beside the arrow and inside the shadow margin shows what
            // lies behind the popup instead of a filled rectangle.
            popup.AllowsTransparency = true;
            popup.Opened += new EventHandler(decoratedPopup_Opened);
            popup.Closed += new EventHandler(decoratedPopup_Closed);
        }

        protected override Size MeasureOverride(Size constraint)
        {
            // The desired size is the child plus border plus padding on both axes, plus
            // ArrowHeight along the arrow's axis. With a 100x40 child, 1-wide border and padding
            // and a Left arrow: 100 + 16 + 2 + 2 = 120 wide and 40 + 2 + 2 = 44 high.
            Size size = new Size(0, 0);
            double height = 0;
            double width = 0;

            Size border = new Size(BorderThickness.Left + BorderThickness.Right, BorderThickness.Top + BorderThickness.Bottom);
            Size padding = new Size(Padding.Left + Padding.Right, Padding.Top + Padding.Bottom);

            if (ArrowDirection == ArrowDirectionMode.Top || ArrowDirection == ArrowDirectionMode.Bottom)
            {
                height = ArrowHeight;
            }
            else
            {
                width = ArrowHeight;
            }

            if (Child != null)
            {
                // The constraint is ignored: the child is measured with unlimited space, so the
                // box always sizes to the child's preferred size.
                Child.Measure(new Size(double.PositiveInfinity, double.PositiveInfinity));
                size.Height = Child.DesiredSize.Height + height + border.Height + padding.Height;
                size.Width = Child.DesiredSize.Width + width + border.Width + padding.Width;
            }
            else
            {
                size.Height = height + border.Height + padding.Height;
                size.Width = width + border.Width + padding.Width;
            }

            return size;
        }

        protected override Size ArrangeOverride(Size arrangeSize)
        {
            Point childLocation = new Point();
            // The child starts inside the left and top border and padding. Only Left and Top
            // arrows, which come before the content, push it further by ArrowHeight; Right and
            // Bottom arrows lie after the content and leave the offset unchanged.
            if (ArrowDirection == ArrowDirectionMode.Right)
            {
                childLocation = new Point(BorderThickness.Left + Padding.Left, BorderThickness.Top + Padding.Top);
            }
            else if (ArrowDirection == ArrowDirectionMode.Left)
            {
                childLocation = new Point(BorderThickness.Left + ArrowHeight + Padding.Left, BorderThickness.Top + Padding.Top);
            }
            else if (ArrowDirection == ArrowDirectionMode.Bottom)
            {
                childLocation = new Point(BorderThickness.Left + Padding.Left, BorderThickness.Top + Padding.Top);
            }
            else if (ArrowDirection == ArrowDirectionMode.Top)
            {
                childLocation = new Point(BorderThickness.Left + Padding.Left, BorderThickness.Top + ArrowHeight + Padding.Top);
            }
            // The child gets exactly its desired size, so any extra space given to the decorator
            // is not passed on to it.
            Size layout = new Size(Child.DesiredSize.Width, Child.DesiredSize.Height);
            Child.Arrange(new Rect(childLocation, layout));

            return arrangeSize;
        }

        protected override void OnRender(DrawingContext drawingContext)
        {
            base.OnRender(drawingContext);

            // The content size comes from the child's RenderSize, which excludes its margin;
            // GetPoints adds back padding, child margin and half the border widths.
            UIElement element = Child;
            Popup popup = FindPopup(element);

            PathGeometry path = null;
            Pen pen = new Pen();
            Brush brush = BorderBrush;

            // A single closed path with one pen works only when all four sides share one
            // thickness; otherwise each side needs its own pen.
            if (BorderThickness.Bottom == BorderThickness.Top && BorderThickness.Left == BorderThickness.Right && BorderThickness.Top == BorderThickness.Left)
            {
                pen = new Pen(brush, BorderThickness.Top);

                // Each vertex list walks the outline clockwise from the top-left corner and
                // splices the three arrow vertices into the edge that carries the arrow. For Left
                // and Top, the delta shifts the rectangle by ArrowHeight so the arrow fits in
                // front of it.
                if (ArrowDirection == ArrowDirectionMode.Right)
                {
                    InfoBoxDrawingPoints infoBoxDrawingPoints = GetPoints(ArrowHeight, ArrowWidth, ArrowDistanceFromDecoratorVertex, element.RenderSize.Height, element.RenderSize.Width, new Point(0, 0));
                    path = ComputePath(new List<Point> { infoBoxDrawingPoints.topLeftVertex, infoBoxDrawingPoints.topRightVertex, infoBoxDrawingPoints.arrowLeftVertex, infoBoxDrawingPoints.arrowCenterVertex, infoBoxDrawingPoints.arrowRightVertex, infoBoxDrawingPoints.bottomRightVertex, infoBoxDrawingPoints.bottomLeftVertex });
                }
                else if (ArrowDirection == ArrowDirectionMode.Left)
                {
                    InfoBoxDrawingPoints infoBoxDrawingPoints = GetPoints(ArrowHeight, ArrowWidth, ArrowDistanceFromDecoratorVertex, element.RenderSize.Height, element.RenderSize.Width, new Point(ArrowHeight, 0));
                    path = ComputePath(new List<Point> { infoBoxDrawingPoints.topLeftVertex, infoBoxDrawingPoints.topRightVertex, infoBoxDrawingPoints.bottomRightVertex, infoBoxDrawingPoints.bottomLeftVertex, infoBoxDrawingPoints.arrowLeftVertex, infoBoxDrawingPoints.arrowCenterVertex, infoBoxDrawingPoints.arrowRightVertex });
                }
                else if (ArrowDirection == ArrowDirectionMode.Bottom)
                {
                    InfoBoxDrawingPoints infoBoxDrawingPoints = GetPoints(ArrowHeight, ArrowWidth, ArrowDistanceFromDecoratorVertex, element.RenderSize.Height, element.RenderSize.Width, new Point(0, 0));
                    path = ComputePath(new List<Point> { infoBoxDrawingPoints.topLeftVertex, infoBoxDrawingPoints.topRightVertex, infoBoxDrawingPoints.bottomRightVertex, infoBoxDrawingPoints.arrowLeftVertex, infoBoxDrawingPoints.arrowCenterVertex, infoBoxDrawingPoints.arrowRightVertex, infoBoxDrawingPoints.bottomLeftVertex });
                }
                else if (ArrowDirection == ArrowDirectionMode.Top)
                {
                    InfoBoxDrawingPoints infoBoxDrawingPoints = GetPoints(ArrowHeight, ArrowWidth, ArrowDistanceFromDecoratorVertex, element.RenderSize.Height, element.RenderSize.Width, new Point(0, ArrowHeight));
                    path = ComputePath(new List<Point> { infoBoxDrawingPoints.topLeftVertex, infoBoxDrawingPoints.arrowLeftVertex, infoBoxDrawingPoints.arrowCenterVertex, infoBoxDrawingPoints.arrowRightVertex, infoBoxDrawingPoints.topRightVertex, infoBoxDrawingPoints.bottomRightVertex, infoBoxDrawingPoints.bottomLeftVertex });
                }

                // Background fills the same path, arrow included. The pen is centered on the
                // edges, which is why GetPoints insets the corners by half the border thickness.
                drawingContext.DrawGeometry(Background, pen, path);

                return;
            }


            OnRenderNonUniform(drawingContext, element.RenderSize.Height, element.RenderSize.Width);
        }

        /// <summary>
        /// Moves the popup to another side of the target and turns the arrow to face it.
        /// AdjustMargins must run after ArrowDirection is set, because it reads the new side to
        /// decide which margin is zero. The offsets are subtracted, so passing -margin moves the
        /// popup by +margin.
        /// </summary>
        private void NotEnoughScreenSpace(Popup popup, PlacementMode newPlacement, ArrowDirectionMode newArrowDirection, double horizontalSubtract, double verticalSubtract)
        {
            popup.Placement = newPlacement;
            ArrowDirection = newArrowDirection;
            AdjustMargins();
            popup.HorizontalOffset -= horizontalSubtract;
            popup.VerticalOffset -= verticalSubtract;
            // Requests a new layout so the popup picks up the new placement, offsets and
            // arrow-side size.
            popup.InvalidateMeasure();
        }

        /// <summary>
        /// Undoes whatever decoratedPopup_Opened changed, so each opening starts from the
        /// placement, offsets and arrow side saved at initialization. Without this, the -= offset
        /// adjustments would accumulate across openings.
        /// </summary>
        private void decoratedPopup_Closed(object sender, EventArgs e)
        {
            (sender as Popup).Placement = oldPopupPlacement;

            Popup popup = sender as Popup;

            ArrowDirection = oldArrowDirection;
            popup.VerticalOffset = oldVerticalOffset;
            popup.HorizontalOffset = oldHorizontalOffset;

            // The margins are recomputed for the restored arrow side.
            AdjustMargins();
        }

        private void decoratedPopup_Opened(object sender, System.EventArgs e)
        {
            Popup popup = sender as Popup;

            if (popup.PlacementTarget != null)
            {
                UIElement placementTarget = popup.PlacementTarget;
                UIElement self = Child;

                // This centers the tip on a target that is narrower than the child. The tip lies
                // ArrowWidth / 2 + ArrowDistanceFromDecoratorVertex = 36 from the box edge. For a
                // 24-wide target the offset drops by 36 - 12 = 24, so the tip lands 12 into the
                // target, at its middle.
                if ((ArrowDirection == ArrowDirectionMode.Top || ArrowDirection == ArrowDirectionMode.Bottom)
                    && placementTarget.RenderSize.Width < self.RenderSize.Width)
                {
                    popup.HorizontalOffset -= ArrowWidth / 2 + ArrowDistanceFromDecoratorVertex - placementTarget.RenderSize.Width / 2;
                }
                else if ((ArrowDirection == ArrowDirectionMode.Left || ArrowDirection == ArrowDirectionMode.Right)
                    && placementTarget.RenderSize.Height < self.RenderSize.Height)
                {
                    // This is the same centering along the vertical axis, used when the arrow is
                    // on a side and the target is shorter than the child.
                    popup.VerticalOffset -= ArrowWidth / 2 + ArrowDistanceFromDecoratorVertex - placementTarget.RenderSize.Height / 2;
                }

                // Screen positions are read after the offset change above, so they show where the
                // box actually ended up relative to the target.
                Point selfDecoratedScreenLocation = this.PointToScreen(new Point(0, 0));
                Point targetScreenLocation = placementTarget.PointToScreen(new Point(0, 0));

                // The shadow's blur radius, or 0 without a drop shadow, is the amount by which the
                // popup is shifted when its side changes, matching the margin AdjustMargins
                // reserves.
                double margin = 0;
                DropShadowEffect shadowEffect = this.Effect as DropShadowEffect;
                if (shadowEffect != null)
                {
                    margin = shadowEffect.BlurRadius;
                }

                // Only one switch happens per opening, since each branch returns. The first pair
                // of tests checks whether the tip's x lies left of the target's left edge or right
                // of its right edge.
                if (popup.Placement == PlacementMode.Top || popup.Placement == PlacementMode.Bottom)
                {
                    // The tip falls left of the target, so the popup moves to the target's left
                    // side with the arrow pointing right. With BlurRadius 10, the horizontal
                    // offset grows by 10 and the vertical offset drops by 10.
                    if (selfDecoratedScreenLocation.X + (ArrowWidth / 2 + ArrowDistanceFromDecoratorVertex) < targetScreenLocation.X)
                    {
                        NotEnoughScreenSpace(popup, PlacementMode.Left, ArrowDirectionMode.Right, -margin, +margin);
                        return;
                    }
                    else if (selfDecoratedScreenLocation.X + (ArrowWidth / 2 + ArrowDistanceFromDecoratorVertex) > targetScreenLocation.X + popup.PlacementTarget.RenderSize.Width)
                    {
                        // The tip falls right of the target's right edge, so the popup moves to
                        // the target's right side with the arrow pointing left.
                        NotEnoughScreenSpace(popup, PlacementMode.Right, ArrowDirectionMode.Left, -margin, +margin);
                        return;
                    }
                    else if (selfDecoratedScreenLocation.Y > targetScreenLocation.Y && popup.Placement == PlacementMode.Top)
                    {
                        // Top placement was asked for, but the box's origin is below the target's,
                        // so the box sits beneath the target; it switches to Bottom with the arrow
                        // on top.
                        NotEnoughScreenSpace(popup, PlacementMode.Bottom, ArrowDirectionMode.Top, 0, -margin);
                        return;
                    }
                    else if (selfDecoratedScreenLocation.Y < targetScreenLocation.Y && popup.Placement == PlacementMode.Bottom)
                    {
                        // Bottom placement was asked for, but the box's origin is above the
                        // target's; it switches to Top with the arrow at the bottom.
                        NotEnoughScreenSpace(popup, PlacementMode.Top, ArrowDirectionMode.Bottom, 0, +margin);
                        return;
                    }
                }
                else if (popup.Placement == PlacementMode.Right || popup.Placement == PlacementMode.Left)
                {
                    // For side placements the same tests run along y: the tip falls below the
                    // target's bottom edge, so the popup moves below the target with the arrow on
                    // top.
                    if (selfDecoratedScreenLocation.Y + (ArrowWidth / 2 + ArrowDistanceFromDecoratorVertex) > targetScreenLocation.Y + popup.PlacementTarget.RenderSize.Height)
                    {
                        NotEnoughScreenSpace(popup, PlacementMode.Bottom, ArrowDirectionMode.Top, +margin, +margin);
                        return;
                    }
                    else if (selfDecoratedScreenLocation.Y + (ArrowWidth / 2 + ArrowDistanceFromDecoratorVertex) < targetScreenLocation.Y)
                    {
                        // The tip falls above the target's top edge, so the popup moves above the
                        // target with the arrow at the bottom.
                        NotEnoughScreenSpace(popup, PlacementMode.Top, ArrowDirectionMode.Bottom, +margin, -margin);
                        return;
                    }
                    else if (selfDecoratedScreenLocation.X < targetScreenLocation.X && popup.Placement == PlacementMode.Right)
                    {
                        // Right placement was asked for, but the box's origin is left of the
                        // target's, so it switches to Left with the arrow pointing right.
                        NotEnoughScreenSpace(popup, PlacementMode.Left, ArrowDirectionMode.Right, +margin, 0);
                        return;
                    }
                    else if (selfDecoratedScreenLocation.X > targetScreenLocation.X && popup.Placement == PlacementMode.Left)
                    {
                        // Left placement was asked for, but the box's origin is right of the
                        // target's, so it switches to Right with the arrow pointing left.
                        NotEnoughScreenSpace(popup, PlacementMode.Right, ArrowDirectionMode.Left, -margin, 0);
                        return;
                    }
                }
            }
            else
            {
                // All arrow alignment is computed from the target, so opening the popup without
                // one is refused.
                throw new InvalidOperationException("PlacementTarget must be set on popup");
            }
        }

        /// <summary>
        /// Draws each straight side as a single line with its own pen, draws the arrow side as an
        /// open polyline with that side's pen, and finally fills the closed outline with
        /// Background.
        /// </summary>
        private void OnRenderNonUniform(DrawingContext drawingContext, double contentHeight, double contentWidth)
        {
            Brush brush = BorderBrush;

            Pen leftBorderPen = new Pen(brush, BorderThickness.Left);
            Pen rightBorderPen = new Pen(brush, BorderThickness.Right);
            Pen topBorderPen = new Pen(brush, BorderThickness.Top);
            Pen bottomBorderPen = new Pen(brush, BorderThickness.Bottom);

            // This pen, used for the fill pass, is transparent, so that pass adds no visible
            // outline; its width is that of the thinnest side.
            Pen borderPenFilling = new Pen(Brushes.Transparent, Math.Min(BorderThickness.Bottom, Math.Min(BorderThickness.Top, Math.Min(BorderThickness.Left, BorderThickness.Right))));

            PathGeometry path = new PathGeometry();

            if (ArrowDirection == ArrowDirectionMode.Bottom)
            {
                InfoBoxDrawingPoints infoBoxDrawingPoints = GetPoints(
                    ArrowHeight,
                    ArrowWidth,
                    ArrowDistanceFromDecoratorVertex,
                    contentHeight,
                    contentWidth,
                    new Point(0, 0));

                // The list holds the three sides that have no arrow. The arrow's side goes to
                // DrawNonUniform separately, so it can bend around the arrow in a single stroke.
                List<PointsPenPair> borderSides = new List<PointsPenPair>
                {
                    new PointsPenPair {pen = topBorderPen, point1 = infoBoxDrawingPoints.topLeftVertex, point2 = infoBoxDrawingPoints.topRightVertex},
                    new PointsPenPair {pen = rightBorderPen, point1 = infoBoxDrawingPoints.topRightVertex, point2 = infoBoxDrawingPoints.bottomRightVertex},
                    new PointsPenPair{pen = leftBorderPen, point1 = infoBoxDrawingPoints.bottomLeftVertex, point2 = infoBoxDrawingPoints.topLeftVertex}
                };

                DrawNonUniform(borderSides, new List<Point> { infoBoxDrawingPoints.bottomRightVertex, infoBoxDrawingPoints.arrowRightVertex, infoBoxDrawingPoints.arrowCenterVertex, infoBoxDrawingPoints.arrowLeftVertex, infoBoxDrawingPoints.bottomLeftVertex }, bottomBorderPen, drawingContext);

                path = ComputePath(new List<Point> { infoBoxDrawingPoints.topLeftVertex, infoBoxDrawingPoints.topRightVertex, infoBoxDrawingPoints.bottomRightVertex, infoBoxDrawingPoints.arrowLeftVertex, infoBoxDrawingPoints.arrowCenterVertex, infoBoxDrawingPoints.arrowRightVertex, infoBoxDrawingPoints.bottomLeftVertex });
            }
            else if (ArrowDirection == ArrowDirectionMode.Top)
            {
                InfoBoxDrawingPoints infoBoxDrawingPoints = GetPoints(
                    ArrowHeight,
                    ArrowWidth,
                    ArrowDistanceFromDecoratorVertex,
                    contentHeight,
                    contentWidth,
                    new Point(0, ArrowHeight));

                List<PointsPenPair> borderSides = new List<PointsPenPair>
                {
                    new PointsPenPair {pen = rightBorderPen, point1 = infoBoxDrawingPoints.topRightVertex, point2 = infoBoxDrawingPoints.bottomRightVertex},
                    new PointsPenPair {pen = bottomBorderPen, point1 = infoBoxDrawingPoints.bottomRightVertex, point2 = infoBoxDrawingPoints.bottomLeftVertex},
                    new PointsPenPair {pen = leftBorderPen, point1 = infoBoxDrawingPoints.bottomLeftVertex, point2 = infoBoxDrawingPoints.topLeftVertex }
                };

                DrawNonUniform(borderSides, new List<Point> { infoBoxDrawingPoints.topLeftVertex, infoBoxDrawingPoints.arrowLeftVertex, infoBoxDrawingPoints.arrowCenterVertex, infoBoxDrawingPoints.arrowRightVertex, infoBoxDrawingPoints.topRightVertex }, topBorderPen, drawingContext);

                path = ComputePath(new List<Point> { infoBoxDrawingPoints.topLeftVertex, infoBoxDrawingPoints.arrowLeftVertex, infoBoxDrawingPoints.arrowCenterVertex, infoBoxDrawingPoints.arrowRightVertex, infoBoxDrawingPoints.topRightVertex, infoBoxDrawingPoints.bottomRightVertex, infoBoxDrawingPoints.bottomLeftVertex });
            }
            else if (ArrowDirection == ArrowDirectionMode.Left)
            {
                InfoBoxDrawingPoints infoBoxDrawingPoints = GetPoints(
                    ArrowHeight,
                    ArrowWidth,
                    ArrowDistanceFromDecoratorVertex,
                    contentHeight,
                    contentWidth,
                    new Point(ArrowHeight, 0));

                List<PointsPenPair> borderSides = new List<PointsPenPair>
                {
                    new PointsPenPair {pen = topBorderPen, point1 = infoBoxDrawingPoints.topLeftVertex, point2 = infoBoxDrawingPoints.topRightVertex},
                    new PointsPenPair {pen = rightBorderPen, point1 = infoBoxDrawingPoints.topRightVertex, point2 = infoBoxDrawingPoints.bottomRightVertex},
                    new PointsPenPair {pen = bottomBorderPen, point1 = infoBoxDrawingPoints.bottomRightVertex, point2 = infoBoxDrawingPoints.bottomLeftVertex }
                };

                DrawNonUniform(borderSides, new List<Point> { infoBoxDrawingPoints.bottomLeftVertex, infoBoxDrawingPoints.arrowRightVertex, infoBoxDrawingPoints.arrowCenterVertex, infoBoxDrawingPoints.arrowLeftVertex, infoBoxDrawingPoints.topLeftVertex }, leftBorderPen, drawingContext);

                path = ComputePath(new List<Point> { infoBoxDrawingPoints.topLeftVertex, infoBoxDrawingPoints.topRightVertex, infoBoxDrawingPoints.bottomRightVertex, infoBoxDrawingPoints.bottomLeftVertex, infoBoxDrawingPoints.arrowRightVertex, infoBoxDrawingPoints.arrowCenterVertex, infoBoxDrawingPoints.arrowLeftVertex });
            }
            else if (ArrowDirection == ArrowDirectionMode.Right)
            {
                InfoBoxDrawingPoints infoBoxDrawingPoints = GetPoints(
                    ArrowHeight,
                    ArrowWidth,
                    ArrowDistanceFromDecoratorVertex,
                    contentHeight,
                    contentWidth,
                    new Point(0, 0));

                List<PointsPenPair> borderSides = new List<PointsPenPair>
                {
                    new PointsPenPair {pen = topBorderPen, point1 = infoBoxDrawingPoints.topLeftVertex, point2 = infoBoxDrawingPoints.topRightVertex},
                    new PointsPenPair {pen = bottomBorderPen, point1 = infoBoxDrawingPoints.bottomRightVertex, point2 = infoBoxDrawingPoints.bottomLeftVertex},
                    new PointsPenPair {pen = leftBorderPen, point1 = infoBoxDrawingPoints.bottomLeftVertex, point2 = infoBoxDrawingPoints.topLeftVertex }
                };

                DrawNonUniform(borderSides, new List<Point> { infoBoxDrawingPoints.topRightVertex, infoBoxDrawingPoints.arrowLeftVertex, infoBoxDrawingPoints.arrowCenterVertex, infoBoxDrawingPoints.arrowRightVertex, infoBoxDrawingPoints.bottomRightVertex }, rightBorderPen, drawingContext);

                path = ComputePath(new List<Point> { infoBoxDrawingPoints.topLeftVertex, infoBoxDrawingPoints.topRightVertex, infoBoxDrawingPoints.arrowLeftVertex, infoBoxDrawingPoints.arrowCenterVertex, infoBoxDrawingPoints.arrowRightVertex, infoBoxDrawingPoints.bottomRightVertex, infoBoxDrawingPoints.bottomLeftVertex });
            }

            // The fill is drawn after all border strokes.
            drawingContext.DrawGeometry(Background, borderPenFilling, path);
        }

        /// <summary>
        /// Reserves BlurRadius on every side except the arrow side, so the shadow has room inside
        /// the popup while the arrow edge stays flush toward the target. For example, BlurRadius 10
        /// with a Top arrow gives Margin (10, 0, 10, 10). Without a drop shadow, BindToMargin is
        /// left as it was.
        /// </summary>
        private void AdjustMargins()
        {
            DropShadowEffect shadowEffect = this.Effect as DropShadowEffect;

            if (shadowEffect != null)
            {
                if (ArrowDirection == ArrowDirectionMode.Top)
                {
                    BindToMargin = new Thickness(shadowEffect.BlurRadius, 0, shadowEffect.BlurRadius, shadowEffect.BlurRadius);
                }
                else if (ArrowDirection == ArrowDirectionMode.Bottom)
                {
                    BindToMargin = new Thickness(shadowEffect.BlurRadius, shadowEffect.BlurRadius, shadowEffect.BlurRadius, 0);
                }
                // Left and Right use separate ifs, but the sides exclude each other, so at most
                // one assignment runs.
                if (ArrowDirection == ArrowDirectionMode.Left)
                {
                    BindToMargin = new Thickness(0, shadowEffect.BlurRadius, shadowEffect.BlurRadius, shadowEffect.BlurRadius);
                }
                if (ArrowDirection == ArrowDirectionMode.Right)
                {
                    BindToMargin = new Thickness(shadowEffect.BlurRadius, shadowEffect.BlurRadius, 0, shadowEffect.BlurRadius);
                }
            }
        }


        /// <summary>
        /// Walks logical parents up to the nearest Popup. Returns null when there is none. The root
        /// of a control's template has no logical parent: the walk goes on from the control it
        /// templates, so the info box tool tip's PART_InfoBoxDecorator finds the tool tip's popup.
        /// </summary>
        private static Popup FindPopup(DependencyObject initial)
        {
            // Each step prefers the logical parent and falls back to the TemplatedParent only when
            // there is no logical parent.
            DependencyObject current = initial;

            while (current != null && !(current is Popup))
            {
                current = LogicalTreeHelper.GetParent(current) ?? (current as FrameworkElement)?.TemplatedParent;
            }

            return current as Popup;
        }

        private InfoBoxDrawingPoints GetPoints(double arrowHeight, double arrowWidth, double arrowDistanceFromDecoratorVertex, double contentHeight, double contentWidth, Point delta)
        {
            // Corners are inset by half the border thickness and shifted by delta. The right and
            // bottom edges add the content size, the opposite half border, both paddings and both
            // child margins.
            Point defaultPoint = new Point(BorderThickness.Left / 2 + delta.X, BorderThickness.Top / 2 + delta.Y);
            // With 1-wide border and padding, zero child margin, a 100-wide child and zero delta,
            // this gives x = 0.5 + 100 + 0.5 + 1 + 1 = 103.
            Point defaultPoint1 = new Point(BorderThickness.Left / 2 + contentWidth + BorderThickness.Right / 2 + Padding.Left + Padding.Right + ChildMargin.Left + ChildMargin.Right + delta.X, BorderThickness.Top / 2 + delta.Y);
            Point defaultPoint2 = new Point(BorderThickness.Left / 2 + contentWidth + BorderThickness.Right / 2 + Padding.Left + Padding.Right + ChildMargin.Left + ChildMargin.Right + delta.X, BorderThickness.Top / 2 + contentHeight + BorderThickness.Bottom / 2 + Padding.Top + Padding.Bottom + ChildMargin.Bottom + ChildMargin.Top + delta.Y);
            Point defaultPoint3 = new Point(BorderThickness.Left / 2 + delta.X, BorderThickness.Top / 2 + contentHeight + BorderThickness.Bottom / 2 + Padding.Top + Padding.Bottom + ChildMargin.Bottom + ChildMargin.Top + delta.Y);

            Point arrowPointLeft = new Point(), arrowPointRight = new Point(), arrowPointCenter = new Point();

            // Arrow vertices ignore delta and place ArrowHeight directly. For a Top arrow with a
            // 1-wide border, the base runs from (20.5, 16.5) to (52.5, 16.5) with the tip at
            // (36.5, 0.5). The rectangle's top edge sits at y = 0.5 + 16 = 16.5 through delta, so
            // the base lies on it.
            if (ArrowDirection == ArrowDirectionMode.Top)
            {
                arrowPointLeft = new Point(BorderThickness.Left / 2 + arrowDistanceFromDecoratorVertex, BorderThickness.Top / 2 + arrowHeight);
                arrowPointCenter = new Point(BorderThickness.Left / 2 + arrowDistanceFromDecoratorVertex + arrowWidth / 2, BorderThickness.Top / 2);
                arrowPointRight = new Point(BorderThickness.Left / 2 + arrowDistanceFromDecoratorVertex + arrowWidth, BorderThickness.Top / 2 + arrowHeight);
            }
            else if (ArrowDirection == ArrowDirectionMode.Bottom)
            {
                // The base sits on the bottom edge and the tip is ArrowHeight below it. Here
                // arrowPointLeft has the larger x and arrowPointRight the smaller.
                arrowPointLeft = new Point(BorderThickness.Left / 2 + arrowDistanceFromDecoratorVertex + arrowWidth, BorderThickness.Top / 2 + contentHeight + BorderThickness.Bottom / 2 + Padding.Bottom + Padding.Top + ChildMargin.Top + ChildMargin.Bottom);
                arrowPointCenter = new Point(BorderThickness.Left / 2 + arrowDistanceFromDecoratorVertex + arrowWidth / 2, BorderThickness.Top / 2 + contentHeight + BorderThickness.Bottom / 2 + arrowHeight + Padding.Bottom + Padding.Top + ChildMargin.Top + ChildMargin.Bottom);
                arrowPointRight = new Point(BorderThickness.Left / 2 + arrowDistanceFromDecoratorVertex, BorderThickness.Top / 2 + contentHeight + BorderThickness.Bottom / 2 + Padding.Bottom + Padding.Top + ChildMargin.Top + ChildMargin.Bottom);
            }
            else if (ArrowDirection == ArrowDirectionMode.Left)
            {
                // The tip sits at x = BorderThickness.Left / 2, and the base at x plus
                // ArrowHeight, where the rectangle's left edge lands after the caller's delta of
                // ArrowHeight.
                arrowPointLeft = new Point(BorderThickness.Left / 2 + arrowHeight, BorderThickness.Top / 2 + arrowDistanceFromDecoratorVertex + arrowWidth);
                arrowPointCenter = new Point(BorderThickness.Left / 2, arrowWidth / 2 + arrowDistanceFromDecoratorVertex + BorderThickness.Top / 2);
                arrowPointRight = new Point(BorderThickness.Left / 2 + arrowHeight, arrowDistanceFromDecoratorVertex + BorderThickness.Top / 2);

            }
            else
            {
                // Any side other than Top, Bottom and Left lands here, meaning Right: the base
                // lies on the right edge and the tip is ArrowHeight further out.
                arrowPointLeft = new Point(BorderThickness.Left / 2 + contentWidth + BorderThickness.Right / 2 + Padding.Left + Padding.Right + ChildMargin.Left + ChildMargin.Right, BorderThickness.Top / 2 + arrowDistanceFromDecoratorVertex);
                arrowPointCenter = new Point(BorderThickness.Left / 2 + contentWidth + BorderThickness.Right / 2 + arrowHeight + Padding.Left + Padding.Right + ChildMargin.Left + ChildMargin.Right, arrowWidth / 2 + arrowDistanceFromDecoratorVertex + BorderThickness.Top / 2);
                arrowPointRight = new Point(BorderThickness.Left / 2 + contentWidth + BorderThickness.Right / 2 + Padding.Left + Padding.Right + ChildMargin.Left + ChildMargin.Right, arrowDistanceFromDecoratorVertex + BorderThickness.Top / 2 + arrowWidth);
            }

            // The corners are passed as top-left and top-right, then defaultPoint3 (bottom-left)
            // before defaultPoint2 (bottom-right).
            return new InfoBoxDrawingPoints(defaultPoint, defaultPoint1, defaultPoint3, defaultPoint2, arrowPointLeft, arrowPointCenter, arrowPointRight);
        }

        /// <summary>
        /// Builds one figure that visits the points in order. A closed figure gets a final edge
        /// back to points[0]; an open one, as used for an arrow side, stops at the last point. The
        /// list must not be empty, since points[0] is read.
        /// </summary>
        private PathGeometry ComputePath(List<Point> points, bool isClosed = true)
        {
            PathGeometry path = new PathGeometry();
            PathFigure pathfigure = new PathFigure();
            pathfigure.StartPoint = points[0];
            pathfigure.IsClosed = isClosed;
            foreach (Point p in points)
            {
                pathfigure.Segments.Add(new LineSegment(p, true));
            }
            path.Figures.Add(pathfigure);

            return path;
        }

        /// <summary>
        /// The side pairs are drawn one line each, so every side keeps its own pen thickness.
        /// </summary>
        private void DrawNonUniform(List<PointsPenPair> pointsPenPair, List<Point> arrowEdgePoints, Pen arrowEdgePen, DrawingContext drawingContext)
        {
            foreach (var point in pointsPenPair)
            {
                drawingContext.DrawLine(point.pen, point.point1, point.point2);
            }

            PathGeometry path = ComputePath(arrowEdgePoints, false);

            // A null brush means the arrow edge is stroked only; OnRenderNonUniform supplies the
            // fill afterwards.
            drawingContext.DrawGeometry(null, arrowEdgePen, path);
        }

        /// <summary>
        /// All these fields are assigned in the static constructor. ChildMargin and BindToMargin
        /// stay private, so only this class binds or writes them.
        /// </summary>
        private static readonly DependencyProperty ChildMarginProperty;
        public static readonly DependencyProperty ArrowDirectionProperty;
        public static readonly DependencyProperty BorderThicknessProperty;
        public static readonly DependencyProperty BorderBrushProperty;
        public static readonly DependencyProperty BackgroundProperty;
        public static readonly DependencyProperty PaddingProperty;
        private static DependencyProperty BindToMarginProperty;
    }
}
