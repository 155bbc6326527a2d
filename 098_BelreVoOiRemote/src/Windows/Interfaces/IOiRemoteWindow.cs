/*
 * Window abstraction shaped like a WPF Window: title, state, size, closing, activation, and
 * showing either modelessly with Show or modally with ShowDialog.
 */
namespace BelreVo.OiRemote.Windows.Interfaces
{
    public interface IOiRemoteWindow
    {
        string Title { get; set; }

        System.Windows.WindowState WindowState { get; set; }

        double Width { get; set; }
        double Height { get; set; }
        void Close();
        void Show();
        bool? ShowDialog();
        bool Activate();
    }
}
