/*
 * Abstracts showing a message dialog; options may be omitted.
 */
using Microsoft.VisualBasic;
using DMUtilities;

namespace QuavoTec
{
    public interface ICustomWinformDialogWrapper
    {
        MsgBoxResult ShowDialog(string message, CustomWinformDialogOptions options = null);
    }
}
