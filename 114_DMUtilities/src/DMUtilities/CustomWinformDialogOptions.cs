/*
 * Holds the settings for one custom message dialog. Unset properties keep these defaults: text
 * wrapping on, and hyperlinks, forced topmost and a hidden close button off.
 */
using Microsoft.VisualBasic;
using System;

namespace DMUtilities
{
    public class CustomWinformDialogOptions
    {
        public string Caption { get; set; } = "Contoso";

        public MsgBoxStyle BoxStyle { get; set; }

        public MsgBoxStyle IconStyle { get; set; }

        public uint AcceptBtnIdx { get; set; }

        public uint CancelBtnIdx { get; set; }

        public bool UseHyperlinkedText { get; set; } = false;

        public bool ForceDialogWindowOnTop { get; set; } = false;

        public bool TextWrap { get; set; } = true;

        /// <summary>
        /// Left unset, the handle is IntPtr.Zero.
        /// </summary>
        public IntPtr ParentHandle { get; set; }

        public bool HideCloseButton { get; set; } = false;
    }
}
