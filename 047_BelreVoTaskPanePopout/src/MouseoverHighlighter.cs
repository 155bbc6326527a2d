/*
 * Sets a target control's background to a highlight color while the mouse is over a trigger
 * control, and restores the earlier color when the mouse leaves. The two-argument constructor uses
 * one control as both trigger and target.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace BelreVo.TaskPane.Popout
{
    internal class MouseoverHighlighter
    {
        private Control _triggerControl, _highlightTarget;
        private Color _savedColor, _highlightColor;

        public MouseoverHighlighter(Control control, Color highlightColor) : this(control, highlightColor, control) { }

        public MouseoverHighlighter(Control controlWithMouseTrigger, Color highlightColor, Control controlToHighlight)
        {
            _triggerControl = controlWithMouseTrigger;
            _highlightTarget = controlToHighlight;
            _highlightColor = highlightColor;
            // The control's events hold a reference to this instance, so callers need not keep
            // one.
            _triggerControl.MouseEnter += _triggerControl_MouseEnter;
            _triggerControl.MouseLeave += _triggerControl_MouseLeave;
        }

        private void _triggerControl_MouseEnter(object sender, EventArgs e)
        {
            // The color is captured on every enter, so a background changed between hovers is the
            // one restored.
            _savedColor = _highlightTarget.BackColor;
            _highlightTarget.BackColor = _highlightColor;
        }

        private void _triggerControl_MouseLeave(object sender, EventArgs e)
        {
            _highlightTarget.BackColor = _savedColor;
        }
    }
}
