/*
 * Draws coloured highlight rectangles over a Word editor window using a borderless, click-through,
 * layered popup that covers the editor's screen rectangle. The constructor builds a
 * WordEditorHighlightViewModel from the editor's view model and creates the window owned by the
 * editor. Property changes from that view model decide when the overlay is repainted, realigned,
 * shown or hidden. Painting fills the window with the colour key, black, so it becomes fully
 * transparent. It then fills each highlight's screen rectangle, mapped to client coordinates,
 * which shows at about half opacity.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Lib.Word
{
    public sealed class WordEditorHighlight : NativeWindow, IDisposable
    {
        /// <summary>
        /// Owned by this overlay: Dispose disposes it and sets it to null.
        /// </summary>
        private WordEditorHighlightViewModel _viewModel;

        private readonly WordEditor _wordEditor;

        public WordEditorHighlightViewModel ViewModel
        {
            get { return _viewModel; }
        }

        public WordEditorHighlight(WordEditor wordEditor)
        {
            _viewModel = new WordEditorHighlightViewModel(wordEditor.ViewModel);
            _viewModel.PropertyChanged += ViewModelPropertyChange;

            // GetWindowRect returns screen coordinates, which a popup window uses directly, so the
            // overlay starts exactly over the editor.
            var cp = new CreateParams();
            var wordEditorWindowRect = WinApi.GetWindowRect(wordEditor.Handle);
            cp.X = wordEditorWindowRect.Left;
            cp.Y = wordEditorWindowRect.Top;
            cp.Width = wordEditorWindowRect.Width;
            cp.Height = wordEditorWindowRect.Height;

            cp.Style = unchecked((int) (WinApi.WindowStyles.WS_POPUP));
            // NOACTIVATE and TOOLWINDOW keep the overlay from taking focus or showing in the
            // taskbar. TRANSPARENT lets mouse input fall through to the editor beneath. LAYERED is
            // required for SetLayeredWindowAttributes below.
            cp.ExStyle = (int) (WinApi.WindowStylesEx.WS_EX_LEFT | WinApi.WindowStylesEx.WS_EX_NOACTIVATE | WinApi.WindowStylesEx.WS_EX_TOOLWINDOW |
                                WinApi.WindowStylesEx.WS_EX_LAYERED | WinApi.WindowStylesEx.WS_EX_TRANSPARENT);

            // For a popup window, the parent handle makes the editor its owner, which keeps the
            // overlay above the editor.
            cp.Parent = wordEditor.Handle;

            CreateHandle(cp);

            var colorRef = new WinApi.COLORREF(Color.Black);
            // Colour key black makes every black pixel invisible, and alpha 128 of 255 draws all
            // other pixels at about half opacity, so highlights tint the text without hiding it.
            WinApi.SetLayeredWindowAttributes(Handle, colorRef.dwValue, 128, (uint) (WinApi.LayeredWindowAttributes.LWA_ALPHA | WinApi.LayeredWindowAttributes.LWA_COLORKEY));
            WinApi.ShowWindow(Handle, WinApi.ShowWindowCmd.ShowNoActivate);
            WinApi.SetWindowPos(Handle, wordEditor.Handle, 0, 0, 0, 0, (uint) (WinApi.SetWindowPosFlags.SWP_NOMOVE | WinApi.SetWindowPosFlags.SWP_NOSIZE | WinApi.SetWindowPosFlags.SWP_NOZORDER | WinApi.SetWindowPosFlags.SWP_NOACTIVATE));
            _wordEditor = wordEditor;
        }

        ~WordEditorHighlight()
        {
            Dispose();
        }

        /// <summary>
        /// Only 'Highlights', 'ShowHighlights' and 'IsHidden' have an effect. A 'Highlights' change
        /// while not Visible falls through and does nothing, because showing again repaints anyway.
        /// </summary>
        private void ViewModelPropertyChange(object sender, PropertyChangedEventArgs args)
        {
            if (sender != _viewModel) return;

            if (args.PropertyName.Equals("Highlights") && _viewModel.Visible)
            {
                WinApi.RedrawWindow(Handle, IntPtr.Zero, IntPtr.Zero,
                                    WinApi.RedrawWindowFlags.RDW_INVALIDATE | WinApi.RedrawWindowFlags.RDW_ALLCHILDREN);
                return;
            }

            if (args.PropertyName.Equals("ShowHighlights") || args.PropertyName.Equals("IsHidden"))
            {
                if (_viewModel.Visible)
                {
                    WinApi.ShowWindow(Handle, WinApi.ShowWindowCmd.ShowNoActivate);

                    // The editor may have moved or resized while the overlay was hidden, so the
                    // overlay is realigned before repainting. The final false skips a repaint here
                    // because RedrawWindow follows.
                    var wordEditorWindowRect = WinApi.GetWindowRect(_wordEditor.Handle);
                    WinApi.MoveWindow(Handle, wordEditorWindowRect.Left, wordEditorWindowRect.Top, wordEditorWindowRect.Width, wordEditorWindowRect.Height, false);

                    WinApi.RedrawWindow(Handle, IntPtr.Zero, IntPtr.Zero,
                                        WinApi.RedrawWindowFlags.RDW_INVALIDATE | WinApi.RedrawWindowFlags.RDW_ALLCHILDREN);
                    return;
                }

                WinApi.ShowWindow(Handle, WinApi.ShowWindowCmd.Hide);
            }
        }

        protected override void WndProc(ref Message m)
        {
            try
            {
                if (m.Msg == WinApi.WM_PAINT)
                {
                    // Black matches the colour key, so this clears the previous frame to full
                    // transparency.
                    Brush outerFillBrush = new SolidBrush(Color.Black);
                    var g = Graphics.FromHwnd(m.HWnd);
                    var boundsRect = WinApi.GetClientRect(Handle);

                    g.FillRectangle(outerFillBrush, boundsRect.Left, boundsRect.Top, boundsRect.Width, boundsRect.Height);
                    outerFillBrush.Dispose();

                    foreach (var highlight in _viewModel.Highlights)
                    {
                        var rect = highlight.Rect;
                        var brush = new SolidBrush(highlight.Color);

                        // Highlight rectangles are stored in screen coordinates, so they are
                        // mapped to this window's client area before drawing.
                        WinApi.ScreenToClient(Handle, ref rect);

                        g.FillRectangle(brush, rect.Left, rect.Top, rect.Width, rect.Height);
                        brush.Dispose();
                    }
                    g.Dispose();
                }

                // The message is still passed on so that default handling completes the paint
                // cycle.
                base.WndProc(ref m);
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        public void Dispose()
        {
            if (_viewModel != null)
            {
                _viewModel.Dispose();
                _viewModel = null;
            }

            DestroyHandle();
        }
    }
}
