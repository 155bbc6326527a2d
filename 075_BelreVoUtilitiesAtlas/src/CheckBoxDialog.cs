using System;
using System.Drawing;
using System.Windows.Forms;

namespace BelreVo.Utilities.Atlas
{
    /// <summary>
    /// In-product message dialogbox priting a question/message and a single checkbox item.
    /// </summary>
    // ReSharper disable once RedundantNameQualifier
    internal class CheckBoxDialog : BasicDialog
    {
        /// <summary>
        /// Created in BuildCheckBox, which runs from the base constructor through
        /// AssembleComponents, so it exists before this class's constructor body runs.
        /// </summary>
        private CheckBox checkBox1;
        /// <summary>
        /// Determines whether checkbox is checked or not
        /// </summary>
        public bool IsCheckBoxChecked { get; private set; }

        /// <summary>
        /// Create an in-product confirmation message checkboxdialog box form
        /// </summary>
        /// <param name="caption">Enter the name of the dialog box</param>
        /// <param name="msg">Enter the message to display for the user</param>
        /// <param name="btnLabel">Enter the string for each button to be displayed</param>
        /// <param name="iconType">Use the appropriate string associated with the type of dialog box</param>
        /// <param name="acceptBtnIdx">Button to be treated as simulating OK button click</param>
        /// <param name="cancelBtnIdx">Button to be treated as simulating the Cancel button click</param>
        /// <param name="chkBoxMsg">Message for the checkbox item(s)</param>
        /// <param name="useHyperlinkedText">Used to specify whether or not the LinkLabel class is used/needed at all for displaying text in a dialog</param>
        /// <param name="textWrap">Whether or not message dialog text can wrap if dialog is too long</param>
        public CheckBoxDialog(string caption, string msg, string[] btnLabel, IconType iconType,
            uint acceptBtnIdx, uint cancelBtnIdx, string chkBoxMsg, bool useHyperlinkedText, bool textWrap) :
            base(caption, msg, btnLabel, iconType, acceptBtnIdx, cancelBtnIdx, useHyperlinkedText, textWrap)
        {
            IsCheckBoxChecked = false;
            checkBox1.Text = chkBoxMsg;
        }

        /// <summary>
        /// Mirrored into a property so the state stays readable after the dialog has closed.
        /// </summary>
        private void CheckBox1CheckedChanged(object sender, EventArgs e)
        {
            IsCheckBoxChecked = checkBox1.Checked;
        }

        private void BuildCheckBox()
        {
            checkBox1 = new CheckBox
            {
                AutoSize = true,
                Location = new Point(3, 27),
                Name = "checkBox1",
                Size = new Size(131, 17),
                TabIndex = 0,
                Font = SystemFonts.MessageBoxFont,
                Margin = new Padding(12, 0, 12, 0)
            };
            checkBox1.CheckedChanged += this.CheckBox1CheckedChanged;
        }

        /// <summary>
        /// Replaces the base layout entirely. Because base.AssembleComponents is not called, this
        /// must repeat the EndInit and resume calls for the layouts suspended in
        /// BuildStaticComponents.
        /// </summary>
        protected override void AssembleComponents()
        {
            // Built here because this runs inside the base constructor, before this class's
            // constructor body.
            BuildCheckBox();
            this.tableLayoutPanel1.ColumnCount = 2;
            this.tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize));
            this.tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.AutoSize));
            // Three rows: message, checkbox, buttons.
            this.tableLayoutPanel1.RowCount = 3;
            this.tableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.AutoSize));
            this.tableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.AutoSize));
            this.tableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.AutoSize));
            this.tableLayoutPanel1.Controls.Add(this.flowLayoutPanel1, 0, 2);
            // Column 1 keeps the checkbox aligned under the message text rather than under the
            // icon.
            this.tableLayoutPanel1.Controls.Add(this.checkBox1, 1, 1);
            this.tableLayoutPanel1.Controls.Add(this.label1, 1, 0);
            this.tableLayoutPanel1.SetColumnSpan(this.flowLayoutPanel1, 2);
            this.Controls.Add(this.tableLayoutPanel1);
            if (_iconType != IconType.None)
            {
                this.tableLayoutPanel1.Controls.Add(this.pictureBox1, 0, 0);
                ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            }
            this.flowLayoutPanel1.ResumeLayout(false);
            this.flowLayoutPanel1.PerformLayout();
            this.tableLayoutPanel1.ResumeLayout(false);
            this.tableLayoutPanel1.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
