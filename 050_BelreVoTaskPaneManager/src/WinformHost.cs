using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Windows.Forms.Integration;
using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Manager;

public class WinformHost : Form
{
    private IContainer components;

    private ElementHost elementHostForWPF;

    public WinformHost()
    {
        InitializeComponent();
        // The most recently created host replaces any earlier one in Globals.HostingForm.
        Globals.HostingForm = this;
    }

    /// <summary>
    /// Intializes the host with a WPF User Control
    /// </summary>
    /// <param name="WPFUserControl">The WPF User Control to render</param>
    public void HostWPF(System.Windows.UIElement WPFUserControl)
    {
        elementHostForWPF.Child = WPFUserControl;
        // Making the element host the active control lets keyboard focus reach the WPF content.
        this.ActiveControl = elementHostForWPF;
    }

    protected override CreateParams CreateParams
    {
        get
        {
            // The tool-window extended style keeps the form out of the taskbar and the Alt+Tab
            // list.
            const int WS_EX_TOOLWINDOW = 0x80;
            CreateParams cp = base.CreateParams;
            cp.ExStyle |= WS_EX_TOOLWINDOW;
            return cp;
        }
    }

    /// <summary>
    /// Part of the base class. Need this to be able to dispose the IContainter resources.
    /// </summary>
    /// <param name="disposing"></param>
    protected override void Dispose(bool disposing)
    {
        if (disposing && components != null)
        {
            components.Dispose();
        }

        base.Dispose(disposing);
    }

    /// <summary>
    /// Handles initialization of the component.
    /// </summary>
    private void InitializeComponent()
    {
        elementHostForWPF = new ElementHost();
        base.SuspendLayout();

        elementHostForWPF.AutoSize = true;
        elementHostForWPF.Dock = DockStyle.Fill;
        elementHostForWPF.Location = new Point(0, 0);
        elementHostForWPF.Name = "elementHostForWPF";
        elementHostForWPF.Size = new Size(277, 255);
        elementHostForWPF.TabIndex = 3;
        elementHostForWPF.Text = "elementHost1";
        elementHostForWPF.Child = null;

        base.AutoScaleDimensions = new SizeF(6f, 13f);
        base.AutoScaleMode = AutoScaleMode.Font;
        base.ClientSize = new Size(277, 255);
        base.Controls.Add(elementHostForWPF);
        base.Name = "WinformHost";
        base.ShowIcon = false;
        base.ShowInTaskbar = false;
        base.ResumeLayout(false);
        base.PerformLayout();
    }
}
