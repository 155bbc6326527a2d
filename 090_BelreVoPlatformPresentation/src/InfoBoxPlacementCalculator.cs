/*
 * Finds where an info box with an arrow should appear beside a target rectangle on screen, trying
 * one side after another. For the current side, the public Calculate builds the strip of screen
 * beside the target, an ideal origin centred on the target and an arrow offset. It also supplies
 * lambdas that fix which axis must fit and which may slide. The private Calculate tests the fit
 * and, on failure, calls the public one with the next side. The order runs Bottom, Right, Top,
 * Left, Mouse, and Mouse ends the chain with a null origin.
 */
using System;
using System.Windows;
using System.Windows.Controls.Primitives;
using System.Windows.Media.Effects;
using BelreVo.Platform.Presentation.Converters;

namespace BelreVo.Platform.Presentation
{
    internal class InfoBoxPlacementCalculator
    {
        /// <summary>
        /// Supplies the per-side clearance for the given placement and shadow. The fit test adds it
        /// to the box size, and the arrow shift adds or subtracts it.
        /// </summary>
        private readonly InfoBoxMarginCalculator _marginCalculator = new InfoBoxMarginCalculator();

        public InfoBoxPlacementInfo Calculate(
            Rect screenRect,
            Size toolTipSize,
            Effect dropShadowEffect,
            Rect placementTargetRect,
            PlacementMode currentPlacement,
            double arrowHeight,
            double arrowWidth)
        {
            if (currentPlacement == PlacementMode.Top ||
                currentPlacement == PlacementMode.Bottom)
            {
                Point screenTopLeft;
                var screenWidth = screenRect.Width;

                var newPlacement = currentPlacement == PlacementMode.Top ? PlacementMode.Left : PlacementMode.Right;

                Point toolTipOrigin;
                double screenHeight;

                // The arrow is centred along the box's width: a 200-wide box with a 20-wide arrow
                // gets offset 100 - 10 = 90.
                var arrowOffset = toolTipSize.Width / 2d - arrowWidth / 2;

                if (currentPlacement == PlacementMode.Top)
                {
                    screenTopLeft = screenRect.TopLeft;
                    // Usable area above the target runs from the screen top to the target top, so
                    // its height is the target's Top minus the screen's Top.
                    screenHeight = placementTargetRect.Top - screenRect.Top;

                    toolTipOrigin = new Point(
                        (placementTargetRect.Left + placementTargetRect.Right) / 2 - toolTipSize.Width / 2,
                        placementTargetRect.Top - toolTipSize.Height);
                }
                else
                {
                    // Below the target, the strip starts at the target's bottom edge and spans the
                    // full screen width.
                    screenTopLeft = new Point(screenRect.Left, placementTargetRect.Bottom);
                    screenHeight = screenRect.Bottom - placementTargetRect.Bottom;

                    toolTipOrigin = new Point(
                        (placementTargetRect.Left + placementTargetRect.Right) / 2 - toolTipSize.Width / 2,
                        placementTargetRect.Bottom);
                }

                // Top and bottom boxes must fit vertically in full but may slide horizontally. The
                // difference lambda gives the X shift that brings the overhanging edge back
                // inside: with the strip starting at 0 and the ideal box at Left -30, it is 0 -
                // (-30) = 30 to the right, and an overhang on the right gives a negative value.
                // The arrow lambda moves the offset by that difference plus or minus margin.Left.
                // Its signs depend on the side and on whether the clipped edge is the screen's
                // left edge. A non-drop-shadow effect is replaced by a zero-blur shadow.
                return Calculate(
                    screenRect,
                    toolTipSize,
                    dropShadowEffect as DropShadowEffect ?? new DropShadowEffect { BlurRadius = 0 },
                    placementTargetRect,
                    currentPlacement,
                    arrowHeight,
                    arrowWidth,
                    toolTipOrigin,
                    screenTopLeft,
                    screenWidth,
                    screenHeight,
                    newPlacement,
                    arrowOffset,
                    (intersectingRect, idealRect) => intersectingRect.Height >= idealRect.Height,
                    (intersectingRect, idealRect) => intersectingRect.Width >= idealRect.Width,
                    (intersectingRect, idealRect) => idealRect.Left < intersectingRect.Left
                        ? intersectingRect.Left - idealRect.Left 
                        : intersectingRect.Right - idealRect.Right,
                    (placement, currentOffset, difference, margin, isLeft) => isLeft
                        ? (placement == PlacementMode.Bottom ? currentOffset - difference - margin.Left : currentOffset + difference + margin.Left) 
                        : (placement == PlacementMode.Bottom ? currentOffset - difference + margin.Left : currentOffset + difference - margin.Left),
                    (origin, difference, size) => new Rect(new Point(origin.X + difference, origin.Y), size));
            }
            if (currentPlacement == PlacementMode.Left ||
                currentPlacement == PlacementMode.Right)
            {
                Point screenTopLeft;
                var screenHeight = screenRect.Height;

                // Left gives way to Mouse, which this method does not handle, so the search ends
                // there; Right falls back to Top.
                var newPlacement = currentPlacement == PlacementMode.Left ? PlacementMode.Mouse : PlacementMode.Top;

                Point toolTipOrigin;
                double screenWidth;

                var arrowOffset = toolTipSize.Height / 2d - arrowWidth / 2;

                if (currentPlacement == PlacementMode.Left)
                {
                    screenTopLeft = screenRect.TopLeft;
                    screenWidth = placementTargetRect.Left - screenRect.Left;

                    toolTipOrigin = new Point(
                        placementTargetRect.Left - toolTipSize.Width,
                        (placementTargetRect.Top + placementTargetRect.Bottom) / 2 - toolTipSize.Height / 2);
                }
                else
                {
                    screenTopLeft = new Point(placementTargetRect.Right, screenRect.Top);
                    screenWidth = screenRect.Right - placementTargetRect.Right;

                    toolTipOrigin = new Point(
                        placementTargetRect.Right,
                        (placementTargetRect.Top + placementTargetRect.Bottom) / 2 - toolTipSize.Height / 2);
                }

                // Mirrors the branch above with the axes swapped. The box must fit horizontally in
                // full and may slide vertically, and the shift comes from the top or bottom
                // overhang. The arrow correction uses margin.Top when the box is clipped at the
                // screen top and margin.Bottom otherwise.
                return Calculate(
                    screenRect,
                    toolTipSize,
                    dropShadowEffect as DropShadowEffect ?? new DropShadowEffect { BlurRadius = 0 },
                    placementTargetRect,
                    currentPlacement,
                    arrowHeight,
                    arrowWidth,
                    toolTipOrigin,
                    screenTopLeft,
                    screenWidth,
                    screenHeight,
                    newPlacement,
                    arrowOffset,
                    (intersectingRect, idealRect) => intersectingRect.Width >= idealRect.Width,
                    (intersectingRect, idealRect) => intersectingRect.Height >= idealRect.Height,
                    (intersectingRect, idealRect) => idealRect.Top < intersectingRect.Top
                        ? intersectingRect.Top - idealRect.Top 
                        : intersectingRect.Bottom - idealRect.Bottom,
                    (placement, currentOffset, difference, margin, isTop) => isTop
                        ? (placement == PlacementMode.Left ? currentOffset - difference - margin.Top : currentOffset + difference + margin.Top)
                        : (placement == PlacementMode.Left ? currentOffset - difference + margin.Bottom : currentOffset + difference - margin.Bottom),
                    (origin, difference, size) => new Rect(new Point(origin.X, origin.Y + difference), size));
            }

            // Any other mode, Mouse included, returns no origin and a zero arrow offset, so the
            // caller gets no computed position.
            return new InfoBoxPlacementInfo(currentPlacement, null, 0);
        }

        private InfoBoxPlacementInfo Calculate(
            Rect screenRect,
            Size toolTipSize,
            DropShadowEffect dropShadowEffect,
            Rect placementTargetRect,
            PlacementMode currentPlacement,
            double arrowHeight,
            double arrowWidth,
            Point toolTipOrigin,
            Point screenTopLeft,
            double screenWidth,
            double screenHeight,
            PlacementMode newPlacement,
            double arrowOffset,
            Func<Rect, Rect, bool> necessaryCondition,
            Func<Rect, Rect, bool> optionalCondition,
            Func<Rect, Rect, double> differenceCalculator,
            Func<PlacementMode, double, double, Thickness, bool, double> newArrowOffsetCalculator,
            Func<Point, double, Size, Rect> rectConstructor)
        {
            var idealRect = new Rect(new Point(toolTipOrigin.X, toolTipOrigin.Y), toolTipSize);
            // When the target lies partly off screen, the strip width or height can come out
            // negative. It is clamped to zero because Rect rejects a negative size.
            var screen = new Rect(screenTopLeft, new Size(screenWidth > 0 ? screenWidth : 0, screenHeight > 0 ? screenHeight : 0));
            var margin = _marginCalculator.Convert(currentPlacement, dropShadowEffect);

            // The size handed to the next side is adjusted by arrowHeight with opposite signs on
            // width and height, because the next side runs along the other axis.
            var arrowSize = currentPlacement == PlacementMode.Left || currentPlacement == PlacementMode.Right
                ? toolTipSize.WithAdjustedWidthAndHeight(-arrowHeight, arrowHeight)
                : toolTipSize.WithAdjustedWidthAndHeight(arrowHeight, -arrowHeight);

            // This side is abandoned here only when the box plus margins is too big in both
            // directions at once.
            if (screen.Height < idealRect.Height + margin.Top + margin.Bottom &&
                screen.Width < idealRect.Width + margin.Left + margin.Right)
            {
                return Calculate(
                    screenRect,
                    arrowSize,
                    dropShadowEffect,
                    placementTargetRect,
                    newPlacement,
                    arrowHeight,
                    arrowWidth);
            }

            // Rect.Intersect yields Rect.Empty when the box and strip don't overlap. Its
            // negative-infinite size fails both the Contains check and the necessary condition, so
            // that case moves on to the next side.
            var intersectingRect = Rect.Intersect(screen, idealRect);

            if (intersectingRect.Contains(idealRect))
            {
                return new InfoBoxPlacementInfo(currentPlacement, toolTipOrigin, arrowOffset);
            }

            // The box must fit across the strip in full (height for Top/Bottom, width for
            // Left/Right). Sliding can't repair a box clipped on that axis, so the next side is
            // tried.
            if (!necessaryCondition(intersectingRect, idealRect))
            {
                return Calculate(
                    screenRect,
                    arrowSize,
                    dropShadowEffect,
                    placementTargetRect,
                    newPlacement,
                    arrowHeight,
                    arrowWidth);
            }
            
            if (!optionalCondition(intersectingRect, idealRect))
            {
                var difference = differenceCalculator(intersectingRect, idealRect);
                // The last argument is true when the clipping happened at the screen's leading
                // edge (left for Top/Bottom, top for Left/Right), and it picks the arrow formula.
                var newArrowOffset = newArrowOffsetCalculator(
                    currentPlacement,
                    arrowOffset,
                    difference,
                    margin,
                    currentPlacement == PlacementMode.Left || currentPlacement == PlacementMode.Right
                        ? intersectingRect.Top <= screenRect.Top
                        : intersectingRect.Left <= screenRect.Left);

                var newRect = rectConstructor(toolTipOrigin, difference, toolTipSize);

                // A box larger than the strip along the sliding axis still sticks out after the
                // slide, so the next side is tried.
                if (!screen.Contains(newRect))
                {
                    return Calculate(
                        screenRect,
                        arrowSize,
                        dropShadowEffect,
                        placementTargetRect,
                        newPlacement,
                        arrowHeight,
                        arrowWidth);
                }

                return new InfoBoxPlacementInfo(currentPlacement, newRect.TopLeft, newArrowOffset);
            }

            // Both axes fit, so the box keeps its ideal origin and centred arrow.
            return new InfoBoxPlacementInfo(currentPlacement, toolTipOrigin, arrowOffset);
        }
    }
}
