/*
 * Hosts a WPF browser view inside a WinForms form and keeps the form's chrome in step with a
 * BrowserControlViewModel. Browser must be set before the form loads. The Load handler wraps a
 * BrowserControlView in an ElementHost, binds the form title to the view model's Title and
 * subscribes to its property changes, and only then attaches the resize, paint, shown,
 * size-changed and close handlers. View-model changes drive the system close button, the border
 * style and the minimum and maximum sizes. The theme string picks either a solid background colour
 * or a painted gradient.
 */
namespace BelreVo.Platform.Dialogs
{
    using System;
    using System.Drawing;
    using System.Drawing.Drawing2D;
    using System.Windows.Forms;
    using System.Windows.Forms.Integration;
    using BelreVo.Platform.Dialogs.Properties;
    using BelreVo.Platform.Presentation.Theming;

    public class HtmlDialogWinFormWrapper : Form
    {
        /// <summary>
        /// Must be assigned before Load fires, because the Load handler dereferences it to set up
        /// the binding and to subscribe to its events.
        /// </summary>
        internal BrowserControlViewModel Browser;

        private string _theme;

        private System.ComponentModel.IContainer components;

        public HtmlDialogWinFormWrapper()
        {
            this.InitializeComponent();
        }

        /// <summary>
        /// Carbon sets a solid dark back colour, Quartz is drawn later by the Paint handler, and
        /// any other value only stores the name. Invalidate forces a repaint so the chosen theme
        /// appears at once.
        /// </summary>
        public void SetTheme(string theme)
        {
            this._theme = theme;
            if (theme == ThemeInfo.Carbon.Color)
            {
                this.BackColor = Color.FromArgb(25, 25, 25);
            }

            this.Invalidate();
        }

        /// <summary>
        /// Runs the resize logic once, captures the resulting width and height, then turns AutoSize
        /// off and reapplies that size so the form keeps it.
        /// </summary>
        public void DisableAutoResize()
        {
            this.OnResize(EventArgs.Empty);

            var currentSize = new Size(this.Width, this.Height);
            this.AutoSize = false;
            this.Size = currentSize;
        }

        private void HtmlDialogWFWrapper_Load(object sender, EventArgs e)
        {
            var host = new ElementHost { Dock = DockStyle.Fill, AutoSize = true };
            var htmlDialogView = new BrowserControlView { DataContext = this.Browser };
            host.Child = htmlDialogView;
            this.Controls.Add(host);

            // The Text binding keeps the caption equal to the view model's Title. The
            // PropertyChanged subscription drives the close button, the border style and the size
            // limits.
            this.DataBindings.Add("Text", this.Browser, "Title");
            this.Browser.PropertyChanged += this.OnPropertyChanged;

            // Handlers are attached here rather than in the constructor because SetHandlers
            // subscribes to Browser.Close, which needs Browser to be set.
            this.SetDefaults();
            this.SetHandlers();
        }

        private void HtmlDialogWFWrapper_SizeChanged(object sender, EventArgs e)
        {
            this.Browser.InvalidateCurrentSizes();
        }

        private void HtmlDialogWFWrapper_Shown(object sender, EventArgs e)
        {
            this.Browser.NotifyReadyForFocus();
        }

        private void HtmlDialogWFWrapper_Resize(object sender, EventArgs e)
        {
            this.Invalidate();
        }

        private void HtmlDialogWFWrapper_Paint(object sender, PaintEventArgs e)
        {
            // Only the Quartz theme paints anything: a top-to-bottom gradient from white to a pale
            // blue. An empty client area is skipped because LinearGradientBrush throws on a
            // zero-size rectangle.
            if (this._theme == ThemeInfo.Quartz.Color)
            {
                if (this.ClientRectangle.Height == 0 ||
                    this.ClientRectangle.Width == 0)
                {
                    return;
                }

                using (var brush = new LinearGradientBrush(this.ClientRectangle, Color.White, Color.FromArgb(239, 248, 251), 90f))
                {
                    e.Graphics.FillRectangle(brush, this.ClientRectangle);
                }
            }
        }

        /// <summary>
        /// ResizeBorderThickness feeds both size conversions, so a change to it recomputes both the
        /// minimum and the maximum. Any property not listed here is ignored.
        /// </summary>
        private void OnPropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            var browserViewModel = sender as BrowserControlViewModel;
            switch (e.PropertyName)
            {
                case nameof(BrowserControlViewModel.IsClosingAllowed):
                    this.SetCloseButton(browserViewModel.IsClosingAllowed);
                    return;
                case nameof(BrowserControlViewModel.MinBrowserHeight):
                case nameof(BrowserControlViewModel.MinBrowserWidth):
                    this.SetMinSize(browserViewModel);
                    return;
                case nameof(BrowserControlViewModel.MaxBrowserHeight):
                case nameof(BrowserControlViewModel.MaxBrowserWidth):
                    this.SetMaxSize(browserViewModel);
                    return;
                case nameof(BrowserControlViewModel.ResizeBorderThickness):
                    this.SetMinSize(browserViewModel);
                    this.SetMaxSize(browserViewModel);
                    return;
                case nameof(BrowserControlViewModel.Resizable):
                    this.SetResizable(browserViewModel.Resizable);
                    break;
            }
        }

        /// <summary>
        /// Handles the view model's Close event. If the page is loaded and its intercept-close hook
        /// asks to keep the window open, nothing happens; otherwise the form closes.
        /// </summary>
        private void Form_Close(object sender, EventArgs e)
        {
            if (this.Browser.IsBrowserLoaded && this.Browser.InterceptClose())
            {
                return;
            }

            this.Close();
        }

        private void SetCloseButton(bool enable)
        {
            // Greys out or re-enables the Close entry of the window's system menu through Win32.
            // If no menu handle comes back, nothing changes.
            IntPtr systemMenu = WinFormUtils.GetSystemMenu(this.Handle, false);
            if (systemMenu != IntPtr.Zero)
            {
                WinFormUtils.EnableMenuItem(systemMenu, WinFormUtils.SC_CLOSE, enable ? WinFormUtils.MF_ENABLED : WinFormUtils.MF_GRAYED);
            }
        }

        private void SetResizable(bool resizable)
        {
            if (resizable)
            {
                this.FormBorderStyle = FormBorderStyle.Sizable;
            }
            else
            {
                this.FormBorderStyle = FormBorderStyle.FixedDialog;
            }
        }

        /// <summary>
        /// Converts the view model's content limits plus the resize border into form pixels. A NaN
        /// dimension becomes 0, so that axis has no minimum.
        /// </summary>
        private void SetMinSize(BrowserControlViewModel browserViewModel)
        {
            var minWidth = browserViewModel.MinBrowserWidth;
            var minHeight = browserViewModel.MinBrowserHeight;
            var thickness = browserViewModel.ResizeBorderThickness;
            this.MinimumSize = WinFormUtils.MinMaxSizeConvert(minWidth, minHeight, thickness, false);
        }

        /// <summary>
        /// Uses the same conversion for the maximum, where a NaN dimension becomes int.MaxValue and
        /// leaves that axis unbounded.
        /// </summary>
        private void SetMaxSize(BrowserControlViewModel browserViewModel)
        {
            var maxWidth = browserViewModel.MaxBrowserWidth;
            var maxHeight = browserViewModel.MaxBrowserHeight;
            var thickness = browserViewModel.ResizeBorderThickness;
            this.MaximumSize = WinFormUtils.MinMaxSizeConvert(maxWidth, maxHeight, thickness, true);
        }

        private void SetDefaults()
        {
            this.Icon = Resources.FDS_Transparent;
            this.MinimizeBox = false;
            this.MaximizeBox = false;
            this.TabStop = false;
            this.AllowTransparency = false;
        }

        private void SetHandlers()
        {
            this.Resize += this.HtmlDialogWFWrapper_Resize;
            this.Paint += this.HtmlDialogWFWrapper_Paint;
            this.Shown += this.HtmlDialogWFWrapper_Shown;
            this.SizeChanged += this.HtmlDialogWFWrapper_SizeChanged;
            this.Browser.Close += this.Form_Close;
        }

        /// <summary>
        /// Detaches the WPF child and the ElementHost before base disposal. Controls[0] is the host
        /// added in Load, the only control this class adds.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && this.components != null)
            {
                this.components.Dispose();
            }

            if (this.Controls.Count != 0)
            {
                var host = this.Controls[0] as ElementHost;
                host.Child = null;
                host.Parent = null;
            }

            base.Dispose(disposing);
        }

        /// <summary>
        /// Only Load is subscribed here; every other handler waits for SetHandlers, once Browser is
        /// known.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new Size(284, 262);
            this.Name = "HtmlDialogWFWrapper";
            this.Text = "HtmlDialogWFWrapper";
            this.Load += this.HtmlDialogWFWrapper_Load;
            this.ResumeLayout(false);
        }
    }
}
