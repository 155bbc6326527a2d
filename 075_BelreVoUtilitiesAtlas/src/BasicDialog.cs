using System;
using System.ComponentModel;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;

namespace BelreVo.Utilities.Atlas
{
    /// <summary>
    /// Base template dialog box used for constructing all in-product messages
    /// </summary>
    internal class BasicDialog : Form
    {
        #region Constructors

        protected Label label1;
        /// <summary> Control that manages tooltips throughout the dialog </summary>
        protected ToolTip toolTip1;
        /// <summary> Holds buttons </summary>
        protected FlowLayoutPanel flowLayoutPanel1;
        /// <summary> Control used for positioning </summary>
        protected TableLayoutPanel tableLayoutPanel1;
        /// <summary> Button used to close the dialog box </summary>
        protected Button singleBtn;
        /// <summary> Displays a picture indicating the dialog's icon </summary>
        protected PictureBox pictureBox1;
        /// <summary> Indicates to the containing application which button was clicked for confirmation purposes </summary>
        protected uint _btnClickResult;
        /// <summary> Indicates to the caller which button should be treated as hitting the "Cancel" button </summary>
        protected uint _cancelBtnIdx;
        /// <summary> Indicates to the caller which button should be treated as hitting the "OK" button </summary>
        protected uint _acceptBtnIdx;
        /// <summary> The dialogbox picture to be displayed </summary>
        protected IconType _iconType;
        /// <summary> Whether or not the textbox can wrap </summary>
        protected bool _textWrap;
        protected readonly bool _hideCloseButton;

        protected IContainer components;

        public new string Text
        {
            get { return base.Text; }
            set { base.Text = value; }
        }

        /// <summary>
        /// The button click returned
        /// </summary>
        public uint BtnClickResult { get { return _btnClickResult; } }

        /// <summary>
        /// Constructor prepares dialogbox elements for entire dialogbox lifespan
        /// </summary>
        /// <param name="caption">Caption of the dialog box</param>
        /// <param name="msg">Message displayed</param>
        /// <param name="btnLabel">Label on each button</param>
        /// <param name="iconType">Icon of the message box</param>
        /// <param name="acceptBtnIdx">Button to be treated as simulating OK button click</param>
        /// <param name="cancelBtnIdx">Button to be treated as simulating the Cancel button click</param>
        /// <param name="canUseHyperlinkedText">Whether or not label 1 can have a hyperlink</param>
        /// <param name="textWrap">Whether or not message dialog text can wrap if dialog is too long</param>
        /// <param name="hideCloseButton">Whether or not the close button of the window is hidden</param>
        public BasicDialog(string caption, string msg, string[] btnLabel, IconType iconType,
            uint acceptBtnIdx, uint cancelBtnIdx, bool canUseHyperlinkedText, bool textWrap = false,
            bool hideCloseButton = false)
        {
            _acceptBtnIdx = acceptBtnIdx;
            _cancelBtnIdx = cancelBtnIdx;
            // Defaults to the cancel index, so closing without a button click (Esc, the window's
            // close button, Alt+F4) reports cancelBtnIdx.
            _btnClickResult = cancelBtnIdx;
            _iconType = iconType;
            _textWrap = textWrap;
            _hideCloseButton = hideCloseButton;
            // Order matters: BuildStaticComponents creates label1 and flowLayoutPanel1 and
            // suspends layout. BuildDynamicButtons fills the panel, and AssembleComponents places
            // everything and resumes layout. AssembleComponents is virtual and runs before a
            // derived constructor's body.
            BuildStaticComponents(canUseHyperlinkedText);
            BuildDynamicButtons(btnLabel);
            AssembleComponents();
            // An empty or null caption leaves the form's existing title unchanged.
            if (!string.IsNullOrEmpty(caption))
            {
                Text = caption;
            }
            label1.Text = string.IsNullOrEmpty(msg) ? string.Empty : msg;
            // Must run after BuildStaticComponents, because pictureBox1 exists only when _iconType
            // is not None.
            SetDialogBoxIcon();
        }
        #endregion

        #region Methods 
        /// <summary>
        /// Set the appropriate dialogbox icon
        /// </summary>
        protected void SetDialogBoxIcon()
        {
            if (_iconType == IconType.None) return;
            switch (_iconType)
            {
                case IconType.Error:
                    // The 40x40 icon is stretched into the 33x32 picture box (StretchImage).
                    pictureBox1.Image = new Icon(SystemIcons.Error, 40, 40).ToBitmap();
                    break;
                case IconType.Information:
                    pictureBox1.Image = new Icon(SystemIcons.Information, 40, 40).ToBitmap();
                    break;
                case IconType.Question:
                    pictureBox1.Image = new Icon(SystemIcons.Question, 40, 40).ToBitmap();
                    break;
                case IconType.Warning:
                    pictureBox1.Image = new Icon(SystemIcons.Warning, 40, 40).ToBitmap();
                    break;
                case IconType.Exclamation:
                    pictureBox1.Image = new Icon(SystemIcons.Exclamation, 40, 40).ToBitmap();
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Retrieve the result of the button click denoting success or abortion of the dialog box message
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected void BtnClick(object sender, EventArgs e)
        {
            Button b = (Button)sender;
            // The button Name holds its zero-based index as decimal text (see
            // BuildDynamicButtons), so the result is the index of the clicked button.
            _btnClickResult = Convert.ToUInt32(b.Name);
            Close();
        }

        /// <summary>
        /// Executes on hyperlink click and copies the message text to the clipboard
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        protected virtual void LinkLabel1LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            // Copies the whole message text, not only the clicked link range.
            Clipboard.SetText(label1.Text);
        }

        protected override CreateParams CreateParams
        {
            get
            {
                // Read when the window handle is created. _hideCloseButton is set in the
                // constructor before that, so the style is fixed for the dialog's lifetime.
                if (_hideCloseButton)
                {
                    CreateParams myCp = base.CreateParams; // Hide close button
                    myCp.ClassStyle = myCp.ClassStyle | 0x0200; // same as CS_NOCLOSE
                    return myCp;
                }
                else return base.CreateParams; // inherit parent behavior
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        #endregion

        #region Design
        /// <summary>
        /// Build components whose lifespan is indefinite
        /// </summary>
        /// <param name="useHyperlinkedText"></param>
        protected void BuildStaticComponents(bool useHyperlinkedText)
        {
            components = new Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(BasicDialog));
            // pictureBox1 is created only for a real icon. Every later use is guarded by the same
            // check.
            if (_iconType != IconType.None)
            {
                pictureBox1 = new PictureBox();
                ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            }
            this.toolTip1 = new ToolTip(this.components);
            this.flowLayoutPanel1 = new FlowLayoutPanel();
            this.tableLayoutPanel1 = new TableLayoutPanel();
            // These layouts stay suspended until AssembleComponents. An override must resume them
            // itself.
            this.flowLayoutPanel1.SuspendLayout();
            this.tableLayoutPanel1.SuspendLayout();
            this.SuspendLayout();

            // pictureBox1
            if (_iconType != IconType.None)
            {
                this.pictureBox1.Name = "pictureBox1";
                this.pictureBox1.Size = new System.Drawing.Size(33, 32);
                this.pictureBox1.TabStop = false;
                this.pictureBox1.Margin = new Padding(12, 12, 0, 12);
                this.pictureBox1.SizeMode = PictureBoxSizeMode.StretchImage;
            }
            // 
            // label1
            // 
            if (useHyperlinkedText)
            {
                this.label1 = new LinkLabel();
                ((LinkLabel)(this.label1)).LinkBehavior = LinkBehavior.HoverUnderline;
                ((LinkLabel)(this.label1)).LinkColor = System.Drawing.SystemColors.ControlText;
                ((LinkLabel)(this.label1)).LinkClicked += this.LinkLabel1LinkClicked;
                // The copy tooltip is attached only to the link label, the only variant that
                // copies.
                this.toolTip1.SetToolTip(this.label1, "Click to copy");
            }
            else
            {
                this.label1 = new Label();
            }
            this.label1.Anchor = AnchorStyles.Left | AnchorStyles.Right;
            this.label1.AutoSize = true;
            this.label1.Font = SystemFonts.MessageBoxFont;
            this.label1.Location = new System.Drawing.Point(64, 14);
            this.label1.Name = "label1";
            this.label1.Padding = new Padding(0, 2, 0, 0);
            this.label1.Size = new System.Drawing.Size(63, 15);
            this.label1.TabStop = true;
            this.label1.Margin = new Padding(12);
            // Caps the width at 550 px; height 0 leaves the height unbounded, so long text wraps
            // downward instead of widening the dialog.
            if (_textWrap) { label1.MaximumSize = new System.Drawing.Size(550, 0); }
            // 
            // toolTip1
            // 
            this.toolTip1.AutoPopDelay = 5000;
            this.toolTip1.InitialDelay = 250;
            this.toolTip1.ReshowDelay = 100;
            // 
            // flowLayoutPanel1
            // 
            this.flowLayoutPanel1.Anchor = AnchorStyles.Bottom;
            this.flowLayoutPanel1.AutoSize = true;
            this.flowLayoutPanel1.Controls.Add(this.singleBtn);
            this.flowLayoutPanel1.Name = "flowLayoutPanel1";
            this.flowLayoutPanel1.Size = new System.Drawing.Size(194, 31);
            this.flowLayoutPanel1.WrapContents = false;
            this.flowLayoutPanel1.Margin = new Padding(0, 0, 0, 5);
            // 
            // tableLayoutPanel1
            // 
            this.tableLayoutPanel1.AutoSize = true;
            this.tableLayoutPanel1.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            this.tableLayoutPanel1.Name = "tableLayoutPanel1";
            this.tableLayoutPanel1.Margin = new Padding(0);
            // 
            // dialogBox
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.AutoSize = true;
            this.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "dialogBox";
            this.ShowInTaskbar = false;
            this.SizeGripStyle = SizeGripStyle.Hide;
            this.StartPosition = FormStartPosition.CenterScreen;
        }

        /// <summary>
        /// Build the buttons
        /// </summary>
        /// <param name="btnLabels"></param>
        protected void BuildDynamicButtons(string[] btnLabels)
        {
            // A null array throws here. An empty array yields no buttons and no CancelButton, so
            // the dialog then closes only through the window frame and reports cancelBtnIdx.
            var btnLabelCount = btnLabels.Length;
            for (uint i = 0; i < btnLabelCount; i++)
            {
                this.singleBtn = new Button();
                this.singleBtn.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
                this.singleBtn.AutoSize = true;
                this.singleBtn.Font = SystemFonts.MessageBoxFont;
                this.singleBtn.Location = new System.Drawing.Point(3, 3);
                // BtnClick parses this back with Convert.ToUInt32, so the Name must stay the plain
                // index.
                this.singleBtn.Name = i.ToString();
                this.singleBtn.Size = new System.Drawing.Size(75, 25);
                // All buttons share TabIndex 1. The accept button alone gets 0 and therefore takes
                // first focus, which lets Enter press it.
                this.singleBtn.TabIndex = 1;
                this.singleBtn.Text = btnLabels[i];
                flowLayoutPanel1.Controls.Add(singleBtn);
                singleBtn.Click += this.BtnClick;
                // An out-of-range cancelBtnIdx sets no CancelButton, so Esc does nothing.
                if (i == _cancelBtnIdx) this.CancelButton = singleBtn;
                if (i == _acceptBtnIdx) singleBtn.TabIndex = 0;
            }
        }

        /// <summary>
        /// Grid of 2x2: icon at column 0, row 0; text at column 1, row 0; buttons in row 1, across
        /// both columns. Controls.Add takes column before row.
        /// </summary>
        protected virtual void AssembleComponents()
        {
            this.tableLayoutPanel1.ColumnCount = 2;
            this.tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize));
            this.tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize));
            this.tableLayoutPanel1.RowCount = 2;
            this.tableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.AutoSize));
            this.tableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.AutoSize));
            this.tableLayoutPanel1.Controls.Add(this.flowLayoutPanel1, 0, 1);
            this.tableLayoutPanel1.Controls.Add(this.label1, 1, 0);
            this.tableLayoutPanel1.SetColumnSpan(this.flowLayoutPanel1, 2);
            this.Controls.Add(this.tableLayoutPanel1);
            if (_iconType != IconType.None)
            {
                this.tableLayoutPanel1.Controls.Add(this.pictureBox1, 0, 0);
                ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            }
            // Resumes the layouts suspended in BuildStaticComponents, only after every control has
            // been added.
            this.flowLayoutPanel1.ResumeLayout(false);
            this.flowLayoutPanel1.PerformLayout();
            this.tableLayoutPanel1.ResumeLayout(false);
            this.tableLayoutPanel1.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
        #endregion

        #region Modal dialog position fix
        // This uses a TimerCallback
        private SynchronizationContext _context;
        private TimerCallback _timerDelegate;
        private System.Threading.Timer _pollingTimer;
        private const int _pollNow = 0;  // fire right away!
        private const int _pollingInterval = 1000;// ms
        /// <summary>
        /// Polling must start before ShowDialog, which blocks until the dialog closes.
        /// OnFormClosing stops it.
        /// </summary>
        internal void ShowDialogWithPolling(IWin32Window owner)   // owner is optional (pass null)
        {
            StartPolling();
            ShowDialog(owner);
        }
        /// <summary>
        /// Exceptions from StopPolling and from FormClosing handlers are logged and swallowed
        /// rather than propagated.
        /// </summary>
        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            try
            {
                StopPolling();
                base.OnFormClosing(e);
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }
        /// <summary>
        /// Starts registered TimerCalBack that checks and fixes the position
        /// </summary>
        private void StartPolling()
        {
            try
            {
                // Replaces any timer left from an earlier call.
                StopPolling();// Just in case?
                // Must be called on the UI thread; otherwise Current may be null and every
                // callback fails in Post (logged).
                _context = SynchronizationContext.Current; // we want it back on the UI thread!
                _timerDelegate = PollingTimerCallback;
                // Due time 0 runs the first check immediately, then once every 1000 ms on a
                // thread-pool thread.
                _pollingTimer =
                    new System.Threading.Timer(_timerDelegate, null, _pollNow, _pollingInterval);
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }
        /// <summary>
        /// Stop TimerCallback polling
        /// </summary>
        private void StopPolling()
        {
            try
            {
                if (_pollingTimer != null)
                {
                    // Ensure no more callbacks occur past this point!
                    _pollingTimer.Change(Timeout.Infinite, Timeout.Infinite);
                    _pollingTimer.Dispose();
                    _pollingTimer = null;
                }
                _timerDelegate = null;
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        /// <summary>
        /// Polling task
        /// </summary>
        /// <param name="stateInfo"></param>
        private void PollingTimerCallback(Object stateInfo)
        {
            try
            {
                // The timer fires on a pool thread, while Handle and Activate need the UI thread.
                // Post queues the check there without waiting.
                _context.Post(o => CheckAndFixModalDialogPosition(), null);      // Since modal dialog is running on the UI thread
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }
        /// <summary>
        /// check and fix modal dialog window position to the front
        /// </summary>
        private void CheckAndFixModalDialogPosition()
        {
            try
            {
                var foregroundHwnd = WinApi.GetForegroundWindow();// the active window
                if (foregroundHwnd == Handle)// This dialog is already in front position, yay!
                    return;
                // Acts only when the foreground window is disabled, as the other windows of the
                // thread are while a modal dialog is showing.
                if (WinApi.IsWindowEnabled(foregroundHwnd))// restore operation should work only while the app has a modal dialog in focus
                    return;
                // Use the window process id to determine whether or not both windows are within this program.
                UInt32 foregroundWindowProcessId;
                WinApi.GetWindowThreadProcessId(foregroundHwnd, out foregroundWindowProcessId);
                UInt32 thisWindowProcessId;
                WinApi.GetWindowThreadProcessId(Handle, out thisWindowProcessId);
                // Windows of other processes never cause the dialog to be activated.
                if (foregroundWindowProcessId != thisWindowProcessId) return;   // Not the same program at least!
                Log.Info("Bringing modal dialog back to the top");
                Activate();
            }
            catch (EntryPointNotFoundException)
            {
                // Where user32 has no GetForegroundWindow (Mono), there is nothing to check.
                StopPolling();
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }
        #endregion
    }
}
