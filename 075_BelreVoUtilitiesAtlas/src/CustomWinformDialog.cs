/*
 * Shows a custom dialog in place of a MsgBox: the button part of a MsgBoxStyle becomes a list of
 * localized captions, each tied to a MsgBoxResult, the captions go to CustomDialog.ShowDialog, and
 * the index it returns is turned back into a result. The icon comes in its own MsgBoxStyle
 * parameter and is mapped to an IconType. The cancel index is taken from the button list when it
 * holds Cancel or No.
 */
using System.Collections.Generic;
using System.Linq;
using Microsoft.VisualBasic;

namespace BelreVo.Utilities.Atlas
{
	public static class CustomWinformDialog
	{
        /// <summary>
        /// Ties a caption to its result through a static table keyed by caption text; a caption not
        /// among the six resource strings throws KeyNotFoundException, and two resources with equal
        /// text would make building the table throw.
        /// </summary>
        private class ButtonInfo
        {
            public string Caption { get; private set; }
            public MsgBoxResult MessageResult { get; private set; }

            public ButtonInfo(string label)
            {
                Caption = label;
                MessageResult = _labelToMsgBoxResult[Caption];
            }

            /// <summary>
            /// Filled once, the first time ButtonInfo is used, from the resource strings as read at
            /// that moment.
            /// </summary>
            private static Dictionary<string, MsgBoxResult> _labelToMsgBoxResult = GetLabelToMsgBoxResults();

            private static Dictionary<string, MsgBoxResult> GetLabelToMsgBoxResults()
            {
                return new Dictionary<string, MsgBoxResult>()
                {
                    { Properties.Resources.Abort, MsgBoxResult.Abort },
                    { Properties.Resources.Retry, MsgBoxResult.Retry },
                    { Properties.Resources.Ok, MsgBoxResult.Ok },
                    { Properties.Resources.Yes, MsgBoxResult.Yes },
                    { Properties.Resources.No, MsgBoxResult.No },
                    { Properties.Resources.Cancel, MsgBoxResult.Cancel }
                };
            }
        }

        public static MsgBoxResult ShowDialog(string caption = "BelreVo",
                                              string message = "",
                                              MsgBoxStyle boxStyle = MsgBoxStyle.OkOnly,
                                              MsgBoxStyle iconStyle = MsgBoxStyle.OkOnly,
                                              // the index of the "Accept" button in the input list 'buttons'
                                              uint acceptBtnIdx = 0,
                                              // the index of the "Cancel" button in the input list 'buttons'
                                              uint cancelBtnIdx = 0,
                                              bool useHyperlinkedText = false,
                                              bool forceDialogWindowOnTop =false,
                                              bool textWrap = true, nint parentHandle = default,
                                              bool hideCloseButton = false)
        {
            var buttonInfos = GetButtonsInfo(boxStyle);
            // The caller's cancelBtnIdx is overwritten when a Cancel or No button exists:
            // YesNoCancel gives 2 (Cancel), YesNo gives 1 (No), and OkOnly keeps the value passed,
            // 0 by default.
            if (buttonInfos.Any(x => x.MessageResult == MsgBoxResult.Cancel))
            {
                cancelBtnIdx = (uint)buttonInfos.FindIndex(x => x.MessageResult == MsgBoxResult.Cancel);
            }
            else if (buttonInfos.Any(x => x.MessageResult == MsgBoxResult.No))
            {
                cancelBtnIdx = (uint)buttonInfos.FindIndex(x => x.MessageResult == MsgBoxResult.No);
            }
            
            var customDialogButtonNames = buttonInfos.Select(o => o.Caption).ToList().ToArray();
            var selIdx = CustomDialog.ShowDialog(caption, message, customDialogButtonNames, GetIconType(iconStyle),
                                                 acceptBtnIdx, cancelBtnIdx, useHyperlinkedText, forceDialogWindowOnTop, textWrap, parentHandle, hideCloseButton);
            // The dialog's index must fall within the list; e.g. YesNo with index 0 returns Yes.
            return buttonInfos[(int)selIdx].MessageResult;
        }

	    private static List<ButtonInfo> GetButtonsInfo(MsgBoxStyle boxStyle)
		{
            var buttonList = new List<ButtonInfo>();
            switch (boxStyle)
			{
                // The third button is Cancel, so this style returns Abort, Retry or Cancel.
                case MsgBoxStyle.AbortRetryIgnore:
                    buttonList.Add(new ButtonInfo(Properties.Resources.Abort));
                    buttonList.Add(new ButtonInfo(Properties.Resources.Retry));
                    buttonList.Add(new ButtonInfo(Properties.Resources.Cancel));
					break;

				case MsgBoxStyle.OkCancel:
                    buttonList.Add(new ButtonInfo(Properties.Resources.Ok));
                    buttonList.Add(new ButtonInfo(Properties.Resources.Cancel));
					break;

				case MsgBoxStyle.RetryCancel:
                    buttonList.Add(new ButtonInfo(Properties.Resources.Retry));
                    buttonList.Add(new ButtonInfo(Properties.Resources.Cancel));
					break;

				case MsgBoxStyle.YesNo:
                    buttonList.Add(new ButtonInfo(Properties.Resources.Yes));
                    buttonList.Add(new ButtonInfo(Properties.Resources.No));
					break;

				case MsgBoxStyle.YesNoCancel:
                    buttonList.Add(new ButtonInfo(Properties.Resources.Yes));
                    buttonList.Add(new ButtonInfo(Properties.Resources.No));
                    buttonList.Add(new ButtonInfo(Properties.Resources.Cancel));
					break;

				case MsgBoxStyle.OkOnly:
				// The whole value is compared, so a style with icon or other flags added, such as
				// YesNo plus Question, matches no case and gets a single OK button.
				default:
                    buttonList.Add(new ButtonInfo(Properties.Resources.Ok));
					break;
			}

            return buttonList;
		}

		private static IconType GetIconType(MsgBoxStyle msgBoxIcon)
		{
			switch (msgBoxIcon)
			{
				case MsgBoxStyle.Exclamation:
					return IconType.Exclamation;

				case MsgBoxStyle.Information:
					return IconType.Information;

				// Critical uses the Exclamation icon too.
				case MsgBoxStyle.Critical:
					return IconType.Exclamation;

				case MsgBoxStyle.Question:
					return IconType.Question;

				case MsgBoxStyle.OkOnly:
				// Any other value, including none, shows no icon.
				default:
					return IconType.None;
			}
		}
	}
}
