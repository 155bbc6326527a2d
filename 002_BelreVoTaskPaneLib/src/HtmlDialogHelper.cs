using System;
using BelreVo.Platform.Dialogs;
using BelreVo.TaskPane.Lib.Controls;

namespace BelreVo.TaskPane.Lib
{
    public static class HtmlDialogHelper
    {
        /// <summary>
        /// laucnuh a modal HTML dialog, which will supress sidebar refreshes since it uses its own message loop
        /// </summary>
        public static string[] LaunchHtmlDialog(string url, string[] arguments = null)
        {
            try
            {
                using (var htmlDialog = new HtmlDialog())
                {
                    htmlDialog.Url = url;
                    // Starts hidden; the wrapper below is what shows it modally.
                    htmlDialog.StartHidden = true;

                    // A null arguments value leaves the dialog's own Arguments unchanged.
                    if (arguments != null)
                    {
                        htmlDialog.Arguments = arguments;
                    }

                    // Show the HtmlDialog in a Global popup such that the Browser window will
                    // truly be AlwaysOnTop with respect to this app's other windows
                    var globalPopup = new ModalHtmlDialogWrapper(htmlDialog);
                    globalPopup.ShowModalDialog();
                    
                    // Results are read before the using block disposes the dialog.
                    return htmlDialog.DialogResults;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }

            // Null means the dialog failed, not that it was closed without results.
            return null;
        }
    }
}
