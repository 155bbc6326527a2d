/*
 * Base for WPF pane windows whose user can change only the width. The height is pinned by setting
 * MinHeight, MaxHeight and Height to the root container's height plus the window chrome height,
 * measured once from the first non-empty render. It re-pins on each height change of the
 * container. Once the native window exists, the minimize and maximize bits are cleared from its
 * style. Derived classes supply RootContainer and must call MonitorRootContainerSizeChange to
 * start tracking.
 */
using EvtaTra.UIControls.VBCompatibleControls;
using EvtaTra.Utilities;
using System;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Controls;
using dll = DMUtilities;

namespace BrataRex
{
    /// <summary>
    /// Base class that implements horizontal resizing only behaviour for WPF pane windows.
    /// </summary>
    public abstract class HorizontalResizableOnlyCompatibleWindow : CompatibleWindow
    {
        /// <summary>
        /// Handlers are hooked here, so every derived window gets the button stripping; height
        /// tracking waits for MonitorRootContainerSizeChange.
        /// </summary>
        protected HorizontalResizableOnlyCompatibleWindow(IntPtr parentWindowHandle) : base(parentWindowHandle)
        {
            SourceInitialized += OnSourceInitialized;
        }

        /// <summary>
        /// Chrome height is window height minus content height, taken only while the stored value
        /// is still about zero. Example: ActualHeight 240 with content 200 stores 40 and later
        /// renders keep it. Until it is measured the value is 0, so the window gets exactly the
        /// container's height.
        /// </summary>
        private void ObtainExtraWindowBorderMargin()
        {
            try
            {
                if (!(Content is FrameworkElement contentElement))
                {
                    Logger.LogError("Failed to get content as a content element. This class only supports framework element as its root container.");
                    return;
                }

                if (_windowExtraHeight.IsAlmostEqual(0))
                {
                    _windowExtraHeight = ActualHeight - contentElement.ActualHeight;
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        /// <summary>
        /// Call after the root container exists. It pins the height once right away, then on each
        /// container height change.
        /// </summary>
        protected void MonitorRootContainerSizeChange()
        {
            try
            {
                var rootContainer = RootContainer();
                if (rootContainer == null)
                {
                    Logger.LogWarning("Failed to obtain root container. Disabling resize.");
                    // With no container to measure, resizing is switched off entirely rather than
                    // left unconstrained.
                    ResizeMode = ResizeMode.NoResize;
                    return;
                }

                // The windows height is initially based on content height.
                // This ensures it gets resized to accomendate when the content gets added the window
                UpdateMaxMinHeightForWindow(rootContainer);

                rootContainer.SizeChanged += RootContainerOnSizeChanged;
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to start monitoring root container's size change event", e);
            }
        }

        /// <summary>
        /// Equal Min and Max heights stop vertical dragging while width stays free. Example:
        /// container height 300 with chrome height 40 gives 340 for all three. A zero or NaN height
        /// is ignored, so an unmeasured container never collapses the window.
        /// </summary>
        private void UpdateMaxMinHeightForWindow(FrameworkElement referenceElement)
        {
            try
            {
                // when a window is being loaded, the loaded event (hooked to this function up the call stack) will be invoked inside the 
                // window constructor. However it has no active root container and thus the size could be 0 which will cause the newly loaded content to be compressed.
                const double precision = 0.00000001;
                if (referenceElement.ActualHeight.IsAlmostEqual(0, precision) || double.IsNaN(referenceElement.ActualHeight))
                {
                    return;
                }

                var newEstimatedWindowHeight = referenceElement.ActualHeight + _windowExtraHeight;
                MaxHeight = newEstimatedWindowHeight;
                MinHeight = newEstimatedWindowHeight;
                Height = newEstimatedWindowHeight;
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to update max/min height for the window.", e);
            }
        }

        /// <summary>
        /// Width-only changes are ignored. The sender must be a Panel, as RootContainer returns
        /// one.
        /// </summary>
        private void RootContainerOnSizeChanged(object sender, SizeChangedEventArgs sizeChangedEventArgs)
        {
            try
            {
                if (!sizeChangedEventArgs.HeightChanged)
                {
                    return;
                }

                if (!(sender is Panel rootContainer))
                {
                    Logger.LogWarning("Failed to get event sender as panel. No resizing logic will be executed.");
                    return;
                }

                UpdateMaxMinHeightForWindow(rootContainer);
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        /// <summary>
        /// The base handler runs first. Zero or NaN heights are skipped, so the chrome height is
        /// only taken from a window that has been laid out.
        /// </summary>
        protected override void OnRenderSizeChanged(SizeChangedInfo sizeInfo)
        {
            base.OnRenderSizeChanged(sizeInfo);

            try
            {
                // when a window is being loaded, it will be invoked inside the constructor, thus the actual height is zero it should be ignored
                const double precision = 0.00000001;
                if (ActualHeight.IsAlmostEqual(0, precision) || double.IsNaN(ActualHeight))
                {
                    return;
                }

                ObtainExtraWindowBorderMargin();
            }
            catch (Exception ex)
            {
                Logger.LogError("Failed to handle render size changed event for the window", ex);
            }
        }

        private static void OnSourceInitialized(object sender, EventArgs e)
        {
            try
            {
                DisableMinimizeAndMaximizeButton(sender as Window);
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        /// <summary>
        /// The handle is read from the window passed in; at SourceInitialized the native window
        /// already exists. The style is read, both box bits are masked off, and the result is
        /// written back.
        /// </summary>
        private static void DisableMinimizeAndMaximizeButton(Window targetWindow)
        {
            try
            {
                if (targetWindow == null)
                {
                    Logger.LogError("No source window has been passed in.");
                    return;
                }

                var hwnd = new WindowInteropHelper(targetWindow).Handle;
                var value = dll.Win.GetWindowLongPtr(hwnd, GwlStyle).ToInt32();
                dll.Win.SetWindowLongPtr(hwnd, GwlStyle, new IntPtr(value & ~WsMaximizebox & ~WsMinimizebox));
            }
            catch (Exception e)
            {
                Logger.LogError("Failed to disable minimize/maximize buttons", e);
            }
        }

        protected abstract Panel RootContainer();

        #region private instance fields 

        private double _windowExtraHeight;

        /// <summary>
        /// Win32 style index and the maximize/minimize box bits cleared above.
        /// </summary>
        private const int GwlStyle = -16,WsMaximizebox = 0x10000, WsMinimizebox = 0x20000;

        #endregion
    }
}
