using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

namespace BelreVo.Utilities.Atlas.Tests
{
    /// <summary>
    /// Answers the program's dialogs (CustomDialog) as a user would: while one is open, its timer, which
    /// ticks inside the dialog's modal loop, clicks the button of the next index given (a dialog's buttons
    /// are named by their index) and keeps the dialog's text; a dialog beyond those given is closed.
    /// </summary>
    internal sealed class DialogAnswerer : IDisposable
    {
        private readonly Queue<int> _buttons;
        private readonly Timer _timer = new Timer { Interval = 100 };

        public List<string> Texts { get; } = new List<string>();

        public DialogAnswerer(params int[] buttons)
        {
            _buttons = new Queue<int>(buttons);
            _timer.Tick += (sender, args) => Answer();
            _timer.Start();
        }

        private void Answer()
        {
            var dialog = Application.OpenForms.Cast<Form>().FirstOrDefault(form => form.Visible && form.Controls.Find("label1", true).Any());
            if (dialog == null) return;
            Texts.Add(dialog.Controls.Find("label1", true)[0].Text);
            if (_buttons.Count == 0)
                dialog.Close();
            else
                ((Button)dialog.Controls.Find(_buttons.Dequeue().ToString(), true)[0]).PerformClick();
        }

        public void Dispose() => _timer.Dispose();
    }
}
