using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Lib
{
    /// <summary>
    /// The sidebar's message box: the program's dialog (<see cref="CustomDialog"/>) with the
    /// buttons given; answers the index of the button clicked.
    /// </summary>
    public static class FdsMessageBox
    {
        public enum YesNo
        {
            Yes,
            No
        }

        public static uint Show(string message)
        {
            return CustomDialog.ShowDialog(message: message);
        }

        public static uint Show(string message, string[] buttons, uint acceptButton = 0, uint cancelButton = 0)
        {
            return CustomDialog.ShowDialog(message: message, btnLabels: buttons, acceptBtnIdx: acceptButton, cancelBtnIdx: cancelButton);
        }

        public static YesNo ShowYesNo(string message, uint acceptButton = 0, uint cancelButton = 1)
        {
            return Show(message, new[] { "Yes", "No" }, acceptButton, cancelButton) == 0 ? YesNo.Yes : YesNo.No;
        }
    }
}
