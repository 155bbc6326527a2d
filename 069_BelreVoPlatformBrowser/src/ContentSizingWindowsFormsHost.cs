/*
 * Hosts a Windows Forms control and asks WPF layout for the size the hosted browser reports for
 * its content. When the child is a BrowserAxHost, its ContentsSizeChanged event stores the
 * reported width and height and invalidates measure. MeasureOverride then converts those device
 * pixels into WPF units and returns them, capped by the available constraint. Disposing removes
 * both event subscriptions.
 */
using System.Windows;
using System.Windows.Forms.Integration;
using BelreVo.Interop.BrowserMp.Ax;
using Math = System.Math;
using Visibility = System.Windows.Visibility;
using BelreVo.Platform.Presentation;

namespace BelreVo.Platform.Browser
{
    public class ContentSizingWindowsFormsHost : KeyboardAwareWindowsFormsHost
    {
        private int _browserContentHeight;
        private int _browserContentWidth;

        public ContentSizingWindowsFormsHost()
        {
            ChildChanged += BrowserWinformHost_ChildChanged;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                UnhookSizeChange();
                ChildChanged -= BrowserWinformHost_ChildChanged;
            }

            base.Dispose(disposing);
        }

        /// <summary>
        /// Detaches first so the size handler is attached to the current child at most once.
        /// </summary>
        private void BrowserWinformHost_ChildChanged(object sender, ChildChangedEventArgs e)
        {
            UnhookSizeChange();
            var child = Child as BrowserAxHost;
            if (child != null)
            {
                child.ContentsSizeChanged += browser_ContentsSizeChanged;
            }
        }

        private void browser_ContentsSizeChanged(object sender, _DBrowserEvents_ContentsSizeChangedEvent e)
        {
            _browserContentWidth = e.width;
            _browserContentHeight = e.height;
            InvalidateMeasure();
        }

        /// <summary>
        /// Both dimensions must be non-zero; a report of 0 in either one falls back to the base
        /// measurement.
        /// </summary>
        private bool HaveCustomSize => _browserContentWidth != 0 && _browserContentHeight != 0;

        private void UnhookSizeChange()
        {
            var child = Child as BrowserAxHost;
            if (child != null)
            {
                child.ContentsSizeChanged -= browser_ContentsSizeChanged;
            }
        }

        protected override Size MeasureOverride(Size constraint)
        {
            Size calculatedSize = base.MeasureOverride(constraint);
            if (Visibility == Visibility.Collapsed || Child == null || !HaveCustomSize)
            {
                return calculatedSize;
            }

            Size browserContentSize = GetWpfSizeFromGdi(_browserContentWidth, _browserContentHeight);

            // A negative dimension keeps the base measurement for that axis only.
            double desiredHeight = _browserContentHeight > 0 ? browserContentSize.Height : calculatedSize.Height;

            double desiredWidth = _browserContentWidth > 0 ? browserContentSize.Width : calculatedSize.Width;

            return new Size(Math.Min(desiredWidth, constraint.Width), Math.Min(desiredHeight, constraint.Height));
        }

        /// <summary>
        /// Uses the inverse device transform, so at 144 DPI a 300-pixel width becomes 300 × 96 /
        /// 144 = 200 units. This needs the host to be connected to a presentation source.
        /// </summary>
        private Size GetWpfSizeFromGdi(int gdiWidth, int gdiHeight)
        {
            var source = PresentationSource.FromVisual(this);
            var transformToDevice = source.CompositionTarget.TransformFromDevice;

            return (Size)transformToDevice.Transform(new Point(gdiWidth, gdiHeight));
        }
    }
}
