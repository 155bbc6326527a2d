using Microsoft.VisualBasic;

namespace QuavoTec
{
    public interface ICustomWinformDialogWrapper
    {
        /// <summary>
        /// The result is given as a Visual Basic message box result.
        /// </summary>
        MsgBoxResult ShowDialog(string message, CustomWinformDialogOptions options = null);
    }
}
