/*
 * Thrown when a closed HtmlDialog is shown again; its message asks for a new instance.
 */
using System;


namespace BelreVo.Platform.Dialogs
{
    public sealed class HtmlDialogMultipleUseException : Exception
    {
        public HtmlDialogMultipleUseException() : base("HtmlDialog cannot be reused after it has closed. Create a new instance.") { }
    }
}
