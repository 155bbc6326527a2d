/*
 * Adapts the ICustomDialog interface to the static CustomDialog API. Each method turns the untyped
 * button-label array into strings, casts ICON_TYPE to IconType and passes the other arguments
 * through unchanged. The checkbox variants unpack the returned dialog object into a button result
 * and a checkbox flag. The registry variant first reads an int setting and shows the dialog only
 * when that setting differs from compareValue.
 */
using BelreVo.Interop.CustomDialogBox;
using System;
using System.Linq;

namespace BelreVo.Utilities.Atlas
{
    class DialogBoxWrapper : ICustomDialog
    {
        public uint ShowDialog(string caption, string message, System.Array btnLabel, ICON_TYPE iconType,
            uint acceptBtnIdxArg, uint cancelBtnIdxArg, bool useHyperlinkedText)
        {
            // OfType<object> drops null elements, so {"OK", null, "Cancel"} becomes {"OK",
            // "Cancel"}, and the accept and cancel indexes then refer to the shifted positions.
            var btnLabelAsStrings = btnLabel.OfType<object>().Select(o => o.ToString()).ToArray();
            return CustomDialog.ShowDialog(caption, message, btnLabelAsStrings, (IconType)iconType, acceptBtnIdxArg, cancelBtnIdxArg, useHyperlinkedText);
        }

        public uint ShowDialogWithCheckBox(string caption, string message, System.Array btnLabel, ICON_TYPE iconType,
            uint acceptBtnIdxArg, uint cancelBtnIdxArg, string checkBoxMessage, out bool isCheckBoxChecked)
        {
            var btnLabelAsStrings = btnLabel.OfType<object>().Select(o => o.ToString()).ToArray();
            var customDialog = CustomDialog.ShowDialogWithChkBox(caption, message, btnLabelAsStrings, (IconType)iconType, acceptBtnIdxArg, cancelBtnIdxArg, checkBoxMessage);

            isCheckBoxChecked = customDialog.IsCheckBoxChecked;
            return customDialog.BtnClickResult;
        }

        public void ShowKnowledgeBaseErrDialog(KNOWLEDGE_BASE_ERROR kbError, string message)
        {
            CustomDialog.ShowKnowledgeBaseDialog(kbError, message);
        }

        public uint ShowDialogWithRegistryPersistentCheckBox(string caption, string message, System.Array btnLabel, ICON_TYPE iconType,
            uint acceptBtnIdxArg, uint cancelBtnIdxArg, string checkBoxMessage,
            string regKeyPath, string regValueName, int compareValue)   
        {
            if (RegistryHelper.GetRegistryIntSetting(regKeyPath, regValueName) != compareValue)
            {
                var btnLabelAsStrings = btnLabel.OfType<object>().Select(o => o.ToString()).ToArray();
                var customDialog = CustomDialog.ShowDialogWithChkBox(caption, message, btnLabelAsStrings, (IconType)iconType, acceptBtnIdxArg, cancelBtnIdxArg, checkBoxMessage);

                if (customDialog.IsCheckBoxChecked)
                {
                    // Storing compareValue makes the check at 154 match on later calls, so the
                    // dialog is skipped and 0 is returned.
                    RegistryHelper.SetRegistryIntSetting(regKeyPath, regValueName, compareValue);
                }

                return customDialog.BtnClickResult;
            }
            else
            {
                return 0;

            }
               
        }
    }
}
