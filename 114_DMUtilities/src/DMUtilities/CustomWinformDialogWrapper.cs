/*
 * Adapts the static CustomWinformDialog.ShowDialog call to the ICustomWinformDialogWrapper
 * interface, so callers can depend on an instance, and passes each option property on as a
 * positional argument.
 */
using Microsoft.VisualBasic;
using BelreVo.Utilities.Atlas;
using QuavoTec;

namespace DMUtilities
{
    public class CustomWinformDialogWrapper : ICustomWinformDialogWrapper
    {
        public MsgBoxResult ShowDialog(string message, CustomWinformDialogOptions options = null)
        {
            // A null options argument is replaced by a new instance, so the property defaults
            // apply and no option read throws.
            options = options ?? new CustomWinformDialogOptions();

            var actualBodyMessage = message;

            return
                CustomWinformDialog.ShowDialog(
                    options.Caption,
                    actualBodyMessage,
                    options.BoxStyle,
                    options.IconStyle,
                    options.AcceptBtnIdx,
                    options.CancelBtnIdx,
                    options.UseHyperlinkedText,
                    options.ForceDialogWindowOnTop,
                    options.TextWrap,
                    options.ParentHandle,
                    options.HideCloseButton
            );
        }
    }
}
