/*
 * Swaps a target control's background to a highlight colour while the mouse is over a trigger
 * control, and restores it when the mouse leaves. The two-argument constructor uses the same
 * control as both trigger and target.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace BelreVo.TaskPane.DockingContainer {

	internal class MouseoverHighlighter {

		private Control _triggerControl;
		private Control _highlightTarget;
		private Color _savedColor;
		private Color _highlightColor;

		public MouseoverHighlighter(Control control, Color highlightColor) : this(control, highlightColor, control) { }

		public MouseoverHighlighter(Control controlWithMouseTrigger, Color highlightColor, Control controlToHighlight) {
			this._triggerControl = controlWithMouseTrigger;
			this._highlightTarget = controlToHighlight;
			this._highlightColor = highlightColor;
			this._triggerControl.MouseEnter += this._triggerControl_MouseEnter;
			this._triggerControl.MouseLeave += this._triggerControl_MouseLeave;
		}

		private void _triggerControl_MouseEnter(object sender, EventArgs e) {
			// The colour is captured on each enter, so changes made to the target between hovers
			// are kept.
			this._savedColor = this._highlightTarget.BackColor;
			this._highlightTarget.BackColor = this._highlightColor;
		}

		private void _triggerControl_MouseLeave(object sender, EventArgs e) {
			this._highlightTarget.BackColor = this._savedColor;
		}

	}
}
