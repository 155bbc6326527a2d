/*
 * Event delegate for focus changes, taking the standard sender and EventArgs pair.
 */
using System;

namespace BelreVo.TaskPane.Lib
{
    public delegate void FocusChangeHandler(Object sender, EventArgs e);
}
