using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;
using System.Windows.Media;

namespace BelreVo.Platform.ApplicationInterface
{
    /// <summary>
    /// A component whose window is WPF: the root visual that the component creates is shown in a
    /// child window of the host's window.
    /// </summary>
    // Not abstract: a component's markup may name its root (x:Name), which needs a type it can create.
    public class WpfComponentApplication : ComponentApplication
    {
        private const int WS_CHILD = 0x40000000;
        private const int WS_VISIBLE = 0x10000000;
        private const int WS_CLIPCHILDREN = 0x02000000;

        /// <summary>
        /// Gives a component's window the text options of the components: text laid out for the
        /// display, as the chart control's text host draws it.
        /// </summary>
        public static void SetDefaultTextOptions(DependencyObject element)
        {
            TextOptions.SetTextFormattingMode(element, TextFormattingMode.Display);
        }

        /// <summary>
        /// The application of each root visual that is shown.
        /// </summary>
        private static readonly Dictionary<Visual, WpfComponentApplication> Applications = new Dictionary<Visual, WpfComponentApplication>();

        /// <summary>
        /// Creates the component's content; called once, when the host asks for the window. By
        /// default the content is the root visual that the component's markup sets, bound to the
        /// component.
        /// </summary>
        protected virtual Visual CreateRootVisual()
        {
            if (RootVisual is FrameworkElement element && element.DataContext == null)
                element.DataContext = this;
            return RootVisual;
        }

        public Visual RootVisual { get; set; }

        /// <summary>
        /// Keys of the window that run commands of the component.
        /// </summary>
        public List<HotkeyBinding> HotkeyBindings { get; } = new List<HotkeyBinding>();

        /// <summary>
        /// The same bindings under the name the components' markup gives them.
        /// </summary>
        public List<HotkeyBinding> Hotkeys => HotkeyBindings;

        /// <summary>
        /// The window that shows the root visual, once the host has asked for it.
        /// </summary>
        public IntPtr HostHwnd { get; private set; }

        /// <summary>
        /// Makes the host's window the owner of a window the component opens (its dialogs).
        /// </summary>
        protected void ReparentWindow(Window window)
        {
            new WindowInteropHelper(window).Owner = HostHwnd;
        }

        public override IHostedWindow CreateWindow(IntPtr parentHwnd)
        {
            RootVisual = CreateRootVisual();
            lock (Applications)
            {
                Applications[RootVisual] = this;
            }
            var window = new HostedWindow(this, parentHwnd);
            HostHwnd = window.GetWindow();
            return window;
        }

        /// <summary>
        /// The application whose root visual holds the element, or null.
        /// </summary>
        public static WpfComponentApplication GetApplication(DependencyObject element)
        {
            for (var current = element; current != null; current = (current is Visual ? VisualTreeHelper.GetParent(current) : null) ?? LogicalTreeHelper.GetParent(current))
            {
                lock (Applications)
                {
                    if (current is Visual visual && Applications.TryGetValue(visual, out var application))
                        return application;
                }
            }
            return null;
        }

        private class HostedWindow : IHostedWindow
        {
            private readonly HwndSource _source;
            private readonly WpfComponentApplication _application;

            public HostedWindow(WpfComponentApplication application, IntPtr parentHwnd)
            {
                _application = application;
                var root = application.RootVisual;
                _source = new HwndSource(new HwndSourceParameters("BelreVoComponent")
                {
                    ParentWindow = parentHwnd,
                    WindowStyle = WS_CHILD | WS_VISIBLE | WS_CLIPCHILDREN,
                })
                {
                    RootVisual = root,
                };
                if (root is UIElement element)
                {
                    element.IsKeyboardFocusWithinChanged += (s, e) =>
                        ((bool)e.NewValue ? Activated : Deactivated)?.Invoke(this, EventArgs.Empty);
                }
                _source.Disposed += (s, e) =>
                {
                    lock (Applications)
                    {
                        Applications.Remove(root);
                    }
                    Closed?.Invoke(this, EventArgs.Empty);
                };
            }

            public event EventHandler Closed;
            public event EventHandler Activated;
            public event EventHandler Deactivated;

            public void SetExtent(double width, double height)
            {
                User32.SetWindowPos(_source.Handle, IntPtr.Zero, 0, 0, (int)width, (int)height, User32.SWP_NOZORDER | User32.SWP_NOACTIVATE);
            }

            public bool TranslateAccelerator(MSG msg)
            {
                const int WM_KEYDOWN = 0x0100;
                if (msg.message == WM_KEYDOWN)
                {
                    var key = KeyInterop.KeyFromVirtualKey((int)msg.wParam);
                    if (_application.HotkeyBindings.Exists(binding => binding.TryExecute(key, Keyboard.Modifiers)))
                        return true;
                }
                return ((IKeyboardInputSink)_source).TranslateAccelerator(ref msg, Keyboard.Modifiers);
            }

            public IntPtr GetWindow()
            {
                return _source.Handle;
            }
        }
    }
}
