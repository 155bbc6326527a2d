/*
 * A Windows Forms window with no icon and no taskbar entry, whose single ElementHost fills the
 * client area and shows the WPF element given to HostWPF. Each new instance registers itself as
 * Globals.HostingForm, replacing any earlier form.
 */
using System.ComponentModel;
using System.Drawing;
using System.Windows;
using System.Windows.Forms;
using System.Windows.Forms.Integration;
using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Popout
{
    public class WinformHost : Form
    {
        private IContainer components;
        private ElementHost elementHostForWPF;

        public WinformHost()
        {
            InitializeComponent();
            Globals.HostingForm = this;
        }

        public void HostWPF(UIElement WPFUserControl)
        {
            elementHostForWPF.Child = WPFUserControl;
            ActiveControl = elementHostForWPF; // Needed to ensure TAB order works properly https://msdn.microsoft.com/EN-US/library/ms742873(v=vs.80).aspx
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Layout is suspended while the host is set up and added, then resumed once.
        /// </summary>
        private void InitializeComponent()
        {
            elementHostForWPF = new System.Windows.Forms.Integration.ElementHost();
            SuspendLayout();
            //
            // elementHostForWPF
            // 
            elementHostForWPF.AutoSize = true;
            elementHostForWPF.Dock = System.Windows.Forms.DockStyle.Fill;
            elementHostForWPF.Location = new System.Drawing.Point(0, 0);
            elementHostForWPF.Name = "elementHostForWPF";
            elementHostForWPF.Size = new System.Drawing.Size(277, 255);
            elementHostForWPF.TabIndex = 3;
            elementHostForWPF.Text = "elementHost1";
            elementHostForWPF.Child = null;
            //
            // WinformHost
            //
            AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            ClientSize = new System.Drawing.Size(277, 255);
            Controls.Add(elementHostForWPF);
            Name = "WinformHost";
            ShowIcon = false;
            ShowInTaskbar = false;
            ResumeLayout(false);
            PerformLayout();
        }
    }
}
