/*
 * Subclasses a Word editor window to report moves, repaints and left clicks to a
 * WordEditorViewModel. The constructor attaches to the handle and, depending on WordEditorBinding,
 * creates a WordEditorMonitor that supplies the view model's WordDocument and forwards content and
 * zoom changes. WndProc reduces incoming messages to redraw calls, which carry a moved-or-resized
 * flag, and to menu triggers. Lifetime is shared through AddRef and ReleaseRef. Dispose
 * unsubscribes everything and releases the window handle.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using Constants = BelreVo.Utilities.Atlas.WinApi;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Word;

namespace BelreVo.TaskPane.Lib.Word
{
    public class WordEditor : NativeWindow
    {
        /// <summary>
        /// Carries the screen position of a left click to the view model's menu trigger handler.
        /// </summary>
        internal class MenuTriggerEventArgs : EventArgs
        {
            private readonly bool _enable;
            private readonly Point _pos;

            public bool Enable { get { return _enable; } }
            public Point Pos { get { return _pos; } }

            public MenuTriggerEventArgs(bool enable, Point pos)
            {
                _enable = enable;
                _pos = pos;
            }
        }

        /// <summary>
        /// A custom message in the WM_USER range. WndProc treats it the same way as a
        /// window-position change.
        /// </summary>
        private const int WM_USER_WORDEDITOR_MOVE = Constants.WM_USER + 16;
        /// <summary>
        /// Registered messages from 0xC200 through 0xC3FF are all folded onto this single value in
        /// WndProc.
        /// </summary>
        private const int AirspaceMask = WM_AIRSPACE_NOTIFICATION;
        /// <summary>
        /// The low nine bits that may vary within the folded airspace message range.
        /// </summary>
        private const int AirspaceRangeMask = 0x000001FF;
        private const int WM_AIRSPACE_NOTIFICATION = 0xC200;
        private const int WM_WINDOWPOSCHANGING = 0x0046;
        private const int MK_LBUTTON = 0x0001;

        private readonly WordEditorBinding _binding;
        private readonly WordEditorViewModel _viewModel;
        private WordEditorMonitor _monitor;
        private System.Windows.Controls.ContextMenu _pendingContextMenu;
        private int _lastVertScrollPos;
        private int _lastHorzScrollPos;
        /// <summary>
        /// Starts at 1 for the creator. ReleaseRef disposes the editor once the count drops to
        /// zero.
        /// </summary>
        private int _referenceCount;

        internal event EventHandler<MenuTriggerEventArgs> MenuTriggerHandler;
        internal void OnMenuTrigger(bool enable, Point pos)
        {
            if (MenuTriggerHandler != null)
            {
                MenuTriggerHandler(this, new MenuTriggerEventArgs(enable,pos));
            }
        }

        public WordEditorViewModel ViewModel
        {
            get { return _viewModel; }
        }

        public WordEditor(IntPtr handle, WordEditorBinding binding, WordEditorViewModel viewModel)
        {
            try
            {
                this.AssignHandle(handle);
                _binding = binding;
                _viewModel = viewModel;
                // The -1 scroll positions make sure the first WM_PAINT is always reported as a
                // move.
                _lastVertScrollPos = -1;
                _lastHorzScrollPos = -1;
                _referenceCount = 1;

                // Document binding creates the monitor. The monitor's window reference backs the
                // view model's WordDocument, and content changes are forwarded to the view model.
                if (_binding.BindDocument)
                {
                    _monitor = new WordEditorMonitor(handle);
                    _viewModel.WordDocument = new WordDocument(_monitor.WordWindowRef);
                    _monitor.ContentChanged += _viewModel.OnContentChanged;
                }

                if (_binding.BindPaintEvents)
                {
                    _monitor.ZoomChanged += _viewModel.OnZoomChanged;
                }

                MenuTriggerHandler += _viewModel.OnLeftClickMenuTrigger;
            }
            catch (Exception ex)
            {
                // Construction failures are logged and not rethrown, so the object can exist with
                // only some of its subscriptions made.
                TPLogger.Error("Exception assigning handle: " + ex.Message);
            }
        }

        ~WordEditor()
        {
            Dispose();
        }

        /// <summary>
        /// Each AddRef must be balanced by a ReleaseRef, or the window stays subclassed until
        /// finalization.
        /// </summary>
        public void AddRef()
        {
            _referenceCount++;
        }

        public void ReleaseRef()
        {
            _referenceCount--;
            // With two holders, the first ReleaseRef leaves a count of 1 and returns. The second
            // brings it to 0 and disposes.
            if (_referenceCount > 0)
                return;
            Dispose();
        }

        public void Dispose()
        {
            MenuTriggerHandler -= _viewModel.OnLeftClickMenuTrigger;
            if (_monitor != null)
            {
                // Both handlers are removed before the monitor is disposed, so the view model
                // stops receiving its events.
                _monitor.ZoomChanged -= _viewModel.OnZoomChanged;
                _monitor.ContentChanged -= _viewModel.OnContentChanged;
                _monitor.Dispose();
                _monitor = null;
            }
            ReleaseHandle();
        }

        /// <summary>
        /// The position argument is not used. The menu is only stored here and is opened by the
        /// next plain left click in WndProc.
        /// </summary>
        public void AttachContextMenu(Point pos, System.Windows.Controls.ContextMenu contextMenu)
        {
            _pendingContextMenu = contextMenu;
        }

        private void OnRedraw(object sender, bool movedOrResized)
        {
            if (_binding.BindPaintEvents)
            {
                _viewModel.OnRedraw(this, new WordEditorViewModel.RedrawEventArgs(movedOrResized));
            }
        }
                
        protected override void WndProc(ref Message m)
        {
            try
            {
                var contextMenuIsPending = false;
                var iMsg = m.Msg;
                // Both tests pass only for values from 0xC200 through 0xC3FF. For example, 0xC2A5
                // AND NOT 0x1FF gives 0xC200, so 0xC2A5 is handled as AirspaceMask.
                if (((iMsg & AirspaceMask) == AirspaceMask) && ((iMsg & ~AirspaceRangeMask) == AirspaceMask)) // range high
                {
                    iMsg = AirspaceMask;
                }
                switch (iMsg)
                {
                    case WM_WINDOWPOSCHANGING:
                    case Constants.WM_WINDOWPOSCHANGED:
                    case WM_USER_WORDEDITOR_MOVE:
                    case AirspaceMask:
                        OnRedraw(this, true);
                        break;
                    case Constants.WM_PAINT:
                        // A repaint counts as a move only when a scroll position changed since the
                        // last paint. A plain repaint passes false.
                        int vertScrollPos = (WinApi.GetScrollPos(m.HWnd, Orientation.Vertical));
                        int horzScrollPos = (WinApi.GetScrollPos(m.HWnd, Orientation.Horizontal));
                        if (vertScrollPos != _lastVertScrollPos || horzScrollPos != _lastHorzScrollPos)
                        {
                            _lastHorzScrollPos = horzScrollPos;
                            _lastVertScrollPos = vertScrollPos;
                            OnRedraw(this, true);
                        }
                        else
                        {
                            OnRedraw(this, false);
                        }

                        break;
                    case Constants.WM_LBUTTONDOWN:
                        var fwKeys = (m.WParam.ToInt32() & 0x000000ff);
                        // The low byte of wParam holds the key and button flags. Equality means
                        // only the left button flag is set, so a click with Shift or Ctrl held
                        // does not trigger the menu.
                        if (fwKeys == MK_LBUTTON)
                        {
                            // The short casts keep negative client coordinates. For example,
                            // lParam 0x00C8FFF6 gives x = -10 and y = 200.
                            int x = (short)((m.LParam.ToInt32() & 0x0000ffff));
                            int y = (short)((((uint)m.LParam.ToInt32() & 0xffff0000)) >> 16);
                            var pos = new Point(x, y);
                            // convert to screen coordinates
                            WinApi.ClientToScreen(m.HWnd, ref pos);
                            OnMenuTrigger(true, pos);
                            if (_pendingContextMenu != null)
                            {
                                _pendingContextMenu.IsOpen = true;
                                _pendingContextMenu = null;
                                // The pending menu is cleared so it opens only once. The flag
                                // below keeps this click from reaching Word.
                                contextMenuIsPending = true;
                            }
                        }
                        break;
                }
                if (!contextMenuIsPending)
                {
                    base.WndProc(ref m);
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }
    }
}
