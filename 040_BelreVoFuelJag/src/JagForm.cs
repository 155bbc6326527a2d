/*
 * Hosts the WPF JagMainWindow inside a WinForms dialog through an ElementHost. The constructor
 * builds the controls first, then loads the window and sizes the form by launch mode. When the WPF
 * window closes, its cancel flag becomes the dialog result and is written back to the shared
 * JagArgs, so the caller reads WasOkPressed after the dialog ends.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using BelreVo.Platform.Browser;
using BelreVo.Utilities.Atlas;

namespace BelreVo.Fuel.Jag
{
    public class JagForm : Form
    {
        private readonly JagArgs _args;
        private IContainer components;
        private System.Windows.Forms.Integration.ElementHost elementHost;
        
        public JagForm(JagArgs appArgs)
        {
            // InitializeComponent must run first, because LoadJagWpfContent assigns into
            // elementHost, which is null until then.
            InitializeComponent();
            _args = appArgs;
            LoadJagWpfContent(appArgs);  
        }

        private void LoadJagWpfContent(JagArgs appArgs)
        {
            var jagMainWindow = new JagMainWindow {AppArgs = appArgs, JagFormHandle = Handle};
            jagMainWindow.Closing += JagClosing;
            jagMainWindow.TitleChanged += newTitle => SetTitle(newTitle);

            elementHost.Child = jagMainWindow;
            int height;
            // StylesetManager mode gets a shorter fixed dialog 538 pixels tall; any other mode, or
            // null args, gets 844 with the default border.
            if (appArgs != null && appArgs.LaunchMode == Operation.StylesetManager)
            {
                height = 538;
                FormBorderStyle = FormBorderStyle.FixedDialog;
            }
            else
            {
                height = 844;
            }
            SuspendLayout();
            MinimumSize = new Size(716, 738);
            Size = new Size(765, height);
            AutoScaleMode = AutoScaleMode.Font;
            AutoScaleDimensions = new SizeF(6F, 13F);
            ResumeLayout();
        }

        private string SetTitle(string newTitle)
        {
            try
            {
                Text = newTitle;
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }

            return newTitle;
        }

        private void JagClosing(object sender, CancelEventArgs e)
        {
            // Errors are logged, not rethrown, so none escapes into the WPF window's closing
            // event.
            try
            {
                DialogResult = e.Cancel ? DialogResult.Cancel : DialogResult.OK;
                _args.WasOkPressed = !e.Cancel;
                Close();
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            var resources = new ComponentResourceManager(typeof(JagForm));
            elementHost = new System.Windows.Forms.Integration.ElementHost();
            SuspendLayout();
            elementHost.AutoSize = true;
            elementHost.Dock = DockStyle.Fill;
            elementHost.Location = new Point(0, 0);
            elementHost.Name = "elementHost";
            elementHost.Size = new Size(284, 262);
            elementHost.TabIndex = 0;
            elementHost.Text = "elementHost1";
            elementHost.Child = null;
            AutoScaleDimensions = new SizeF(6F, 13F);
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new Size(284, 262);
            Controls.Add(elementHost);
            Icon = (Icon)resources.GetObject("$this.Icon");
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "JagForm";
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.Manual;
            Text = "ActiveGraph";
            ResumeLayout(false);
            PerformLayout();
        }
    }
}
